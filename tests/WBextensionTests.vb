''' <summary>
''' Exercises the browser helpers against the current user's registry. The tests that write values
''' clear them again in Finally blocks, so each run starts from the same state. The emulation tests
''' clear the EsitoTeoria.exe entry, call a helper, then read the stored number back through
''' GetEmulation. Storing text there instead shows how failure surfaces: InitIE11 returns a message,
''' while InitEDGE throws. Startup builds the real main form, so showing it proves the load handler
''' runs InitIE11.
''' </summary>
Public Class WBextensionTests

    Private Const FeatureSubKey As String = "Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION"
    Private Const IekeyPath As String = "Software\Microsoft\Internet Explorer\Main"

    ' The program's start, short of My.Application.Run: it asks OnCreateMainForm for the main form.
    Private Class Startup
        Inherits Global.EsitoTeoria.My.MyApplication

        Function CreateMainForm() As Form
            OnCreateMainForm()
            Return MainForm
        End Function
    End Class

    ''' <summary>
    ''' Value Nothing removes the entry, and DeleteValue with False ignores a missing name;
    ''' CreateSubKey creates the key if absent.
    ''' </summary>
    Private Shared Sub SetEmulation(Name As String, Value As Object)
        Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey(FeatureSubKey)
        If Value Is Nothing Then key.DeleteValue(Name, False) Else key.SetValue(Name, Value)
        key.Close()
    End Sub

    ''' <summary>
    ''' Gives Nothing for an absent entry, so a cleared value fails the number checks instead of
    ''' throwing.
    ''' </summary>
    Private Shared Function GetEmulation(Name As String) As Object
        Return Registry.GetValue("HKEY_CURRENT_USER\" & FeatureSubKey, Name, Nothing)
    End Function

    <Fact>
    Public Sub MainFormRunsInitIE11OnItsBrowserWhenShown()
        ' Cleared first, so the check below passes only if showing the form writes the value.
        SetEmulation("EsitoTeoria.exe", Nothing)
        Dim form As Form1 = CType(New Startup().CreateMainForm(), Form1)
        Try
            ' Show raises Load, which runs InitIE11 on WebBrowser1.
            form.Show()
            Assert.True(form.WebBrowser1.ScriptErrorsSuppressed)
            Assert.Equal(11001, GetEmulation("EsitoTeoria.exe"))
        Finally
            form.Close()
            SetEmulation("EsitoTeoria.exe", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub InitIE11StoresTheVersionAndReturnsErrorsAsText()
        Dim wb As New WebBrowser()
        Try
            SetEmulation("EsitoTeoria.exe", Nothing)
            Assert.Equal("", InitIE11(wb))
            Assert.True(wb.ScriptErrorsSuppressed)
            Assert.Equal(11001, GetEmulation("EsitoTeoria.exe"))

            ' With text in place of a number, InitIE11 must report the failure as a returned
            ' string, not throw.
            SetEmulation("EsitoTeoria.exe", "abc")
            Assert.StartsWith("Exception: ", InitIE11(wb))
        Finally
            SetEmulation("EsitoTeoria.exe", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub InitEDGEStoresTheVersionForBothNamesAndThrowsOnText()
        Dim wb As New WebBrowser()
        Try
            SetEmulation("EsitoTeoria.exe", Nothing)
            InitEDGE(wb)
            Assert.True(wb.ScriptErrorsSuppressed)
            Assert.Equal(12001, GetEmulation("EsitoTeoria.exe"))
            ' InitEDGE also writes the vshost process name, which the Finally block removes too.
            Assert.Equal(12001, GetEmulation("EsitoTeoria.vshost.exe"))

            SetEmulation("EsitoTeoria.exe", "abc")
            Assert.ThrowsAny(Of Exception)(Sub() InitEDGE(wb))
        Finally
            SetEmulation("EsitoTeoria.exe", Nothing)
            SetEmulation("EsitoTeoria.vshost.exe", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ShowImageStoresYesOrNo()
        ' Ensures the key exists, so OpenSubKey in the cleanup cannot give Nothing.
        Registry.CurrentUser.CreateSubKey(IekeyPath).Close()
        Try
            ShowImage(False)
            Assert.Equal("no", Registry.GetValue("HKEY_CURRENT_USER\" & IekeyPath, "Display Inline Images", Nothing))
            ShowImage(True)
            Assert.Equal("yes", Registry.GetValue("HKEY_CURRENT_USER\" & IekeyPath, "Display Inline Images", Nothing))
        Finally
            Registry.CurrentUser.OpenSubKey(IekeyPath, True).DeleteValue("Display Inline Images", False)
        End Try
    End Sub

    <Fact>
    Public Sub WaitGivesFalseAtTheTimeoutAndOnAnError()
        Dim timer As Stopwatch = Stopwatch.StartNew()
        ' An empty browser with a one-second limit must use up the whole second before Wait gives
        ' False.
        Assert.False(Wait(New WebBrowser(), 1, 0))
        Assert.True(timer.ElapsedMilliseconds >= 1000)
        ' Reading a browser that is not there throws while polling.
        Assert.False(Wait(Nothing, 1, 0))
    End Sub

    <Fact>
    Public Sub WaitElementsGivesMinusTwoAtTheTimeout()
        Dim wb As New WebBrowser()
        ' Both the list form and the single-name form give -2 once the time runs out.
        Assert.Equal(-2, WaitElements(wb, {"login", "div,class,result"}, 1, 0))
        Assert.Equal(-2, WaitElement(wb, "login", 1, 0))
    End Sub

    <Fact>
    Public Sub SelectOnNoNodeGivesNothing()
        Assert.Null(SelectElement(Nothing, "div"))
        Assert.Null(SelectElements(Nothing, "div", "class", "result"))
    End Sub

End Class
