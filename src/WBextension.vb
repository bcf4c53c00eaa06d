' Helpers for driving a WinForms WebBrowser control. Some write per-user Internet Explorer
' registry values for inline images and browser emulation. Others find DOM elements by tag and
' attribute, or poll while pumping the message queue until a page or element is ready. Others run
' injected script to read canvas pixels, or call WinINet's InternetSetOption. WaitElements relies
' on SelectElement, and every page-level helper needs WB.Document to be loaded.
Option Strict On

Imports System.Web
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

''' <summary>
''' The debugger steps over every helper in this module, so breakpoints inside them are needed to
''' trace them.
''' </summary>
<DebuggerStepThrough()>
Module WBextension


    ''' <summary>
    ''' Writes "yes" or "no" as a string to the current user's Display Inline Images value, but only
    ''' when the stored value differs, so repeated calls leave the registry untouched.
    ''' </summary>
    Public Sub ShowImage(ByVal Show As Boolean)
        Dim pName As String, CUValue As String
        Dim newValue As String = If(Show, "yes", "no")
        Dim IekeyPath As String = "Software\Microsoft\Internet Explorer\Main"

        pName = "Display Inline Images"

        'Modifico il registro solo se c'è una variazione
        Using IeKey As RegistryKey = Registry.CurrentUser.OpenSubKey(IekeyPath)
            ' A missing value reads as Nothing, which the test below treats as a change and
            ' writes.
            CUValue = CType(IeKey.GetValue(pName), String)
        End Using
        If CUValue Is Nothing OrElse CUValue <> newValue Then
            Registry.SetValue("HKEY_CURRENT_USER\" & IekeyPath, pName, newValue)
        End If

    End Sub

    ''' <summary>
    ''' Returns the first element, in document order, under Node with the given tag whose attribute,
    ''' trimmed, exactly and case-sensitively equals Value. It returns Nothing for a null node, no
    ''' elements of that tag, or no match.
    ''' </summary>
    Public Function SelectElement(ByVal Node As HtmlElement, _
                                  ByVal TagName As String, _
                                  Optional ByVal Attribute As String = "", _
                                  Optional ByVal Value As String = "") As HtmlElement

        If Node Is Nothing Then Return Nothing

        Dim list As HtmlElementCollection = Node.GetElementsByTagName(TagName)

        If list.Count = 0 Then Return Nothing

        ' Without an attribute, the first element of the tag is returned.
        If Attribute = "" Then Return list(0)

        ' GetAttribute on the hosted document expects the DOM property name, so "class" is mapped
        ' to className.
        If Attribute = "class" Then Attribute = "className"

        For Each H As HtmlElement In list
            'Siccome c'è un import con spazio (") le pagine sono cariche di spazi
            If H.GetAttribute(Attribute).Trim = Value Then Return H
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Same matching as SelectElement, but gathers every match. It returns Nothing when Node is
    ''' null or the tag is absent, yet an empty list when the tag exists and nothing matches, so
    ''' callers must handle both.
    ''' </summary>
    Public Function SelectElements(ByVal Node As HtmlElement, _
                                  ByVal TagName As String, _
                                  Optional ByVal Attribute As String = "", _
                                  Optional ByVal Value As String = "") As List(Of HtmlElement)

        If Node Is Nothing Then Return Nothing

        Dim list As HtmlElementCollection = Node.GetElementsByTagName(TagName)

        If list.Count = 0 Then Return Nothing

        Dim result As New List(Of HtmlElement)

        If Attribute = "class" Then Attribute = "className"

        For Each H As HtmlElement In list
            If H.GetAttribute(Attribute).Trim = Value Then result.Add(H)
        Next

        Return result

    End Function

    ''' <summary>
    ''' Returns True once the control reports Complete and is not busy, or False on timeout or any
    ''' exception. Messages are pumped throughout so the UI keeps repainting and taking clicks.
    ''' </summary>
    Public Function Wait(ByVal WB As System.Windows.Forms.WebBrowser, Optional ByVal TimeOutSec As Integer = 20, Optional ByVal InitialSleep As Integer = 500) As Boolean

        'Aspetto che il WebBrowser finisca il caricamento
        'Objeti come il WebBrowser e La schermata di caricamento necessitano del DoEvents per aggiornare lo schermo
        'Di solito si lascia attivo il doEvents in modo da ricevere eventuali click e abort

        Application.DoEvents()
        System.Threading.Thread.Sleep(InitialSleep)
        Application.DoEvents()
        ' The stopwatch starts after InitialSleep, so the real wait can reach InitialSleep plus
        ' TimeOutSec seconds, e.g. 0.5 s + 20 s with the defaults.
        Dim timeout As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()

        Try
            ' Checked every 100 ms; each pass sleeps and then pumps messages before testing the
            ' timeout.
            While Not (WB.ReadyState = WebBrowserReadyState.Complete And Not WB.IsBusy)
                System.Threading.Thread.Sleep(100)
                Application.DoEvents()
                'Timeout di XX secondi
                If timeout.ElapsedMilliseconds > TimeOutSec * 1000 Then
                    timeout.Stop()
                    Return False
                End If
            End While
        Catch ex As Exception
            ' Any exception while polling gives False, as a timeout does.
            timeout.Stop()
            Return False
        End Try

        timeout.Stop()
        Return True

    End Function


    ''' <summary>
    ''' Sets the per-executable emulation value to 11001, keyed by assembly name plus ".exe",
    ''' creating the subkey if absent. It returns "" on success or a message text on failure, so
    ''' callers test for an empty string.
    ''' </summary>
    Public Function InitIE11(ByVal WB As WebBrowser) As String

        ' Done first, so script errors are suppressed even when the registry step fails.
        WB.ScriptErrorsSuppressed = True

        Try
            Dim BVersion As Integer = 11001 'BrowserVersion.Internet_Explorer_11_default
            Dim HKCU As String = "HKEY_CURRENT_USER\"
            Dim asmName As String = My.Application.Info.AssemblyName

            Dim FeatureSubKey As String = "Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION"
            Dim emuKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(FeatureSubKey)

            If emuKey Is Nothing Then
                'Se non esiste la sottochiave la creo
                emuKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(FeatureSubKey)
                'Scrivere HIVE + KEY+ subKey
                If emuKey Is Nothing Then
                    Return "Impossibile creare la voce di registro per il WebBrowser"
                End If
            End If

            ' A DWORD value comes back boxed and is turned into text here, then read back with
            ' CInt for comparison.
            Dim ofVersion As String = CType(emuKey.GetValue(asmName & ".exe"), String)
            emuKey.Close()
            'Cambio la versione del browser solo se previsto
            If (ofVersion Is Nothing OrElse CInt(ofVersion) <> BVersion) Then
                Registry.SetValue(HKCU & FeatureSubKey, asmName & ".exe", BVersion)
            End If

        Catch ex As Exception
            Return "Exception: " & ex.Message
        End Try

        Return ""

    End Function
    ''' <summary>
    ''' Same registry logic as InitIE11 with 12001, but without a Try, so registry errors reach the
    ''' caller. The subkey is created by SetValue if missing.
    ''' </summary>
    Public Sub InitEDGE(ByVal WB As WebBrowser)

        WB.ScriptErrorsSuppressed = True

        Dim BVersion As Integer = 12001
        Dim HKCU As String = "HKEY_CURRENT_USER\"
        Dim asmName As String = My.Application.Info.AssemblyName

        Dim FeatureSubKey As String = "Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION"

        Dim emuKey As RegistryKey = Registry.CurrentUser.OpenSubKey(FeatureSubKey)
        Dim ofVersion As String = Nothing
        If emuKey IsNot Nothing Then ofVersion = CType(emuKey.GetValue(asmName & ".exe"), String)
        If emuKey IsNot Nothing Then emuKey.Close()

        'Cambio la versione del browser solo se previsto
        If (ofVersion Is Nothing OrElse CInt(ofVersion) <> BVersion) Then
            Registry.SetValue(HKCU & FeatureSubKey, asmName & ".vshost.exe", BVersion)
            Registry.SetValue(HKCU & FeatureSubKey, asmName & ".exe", BVersion)
        End If

    End Sub

    ''' <summary>
    ''' Runs script that must define a JavaScript variable named img, draws it onto a canvas and
    ''' keeps only the first byte of each RGBA pixel. The result is a 4-byte header (width low,
    ''' width high, height low, height high) followed by one byte per pixel in row order.
    ''' </summary>
    Public Function GetImage8(ByVal WB As System.Windows.Forms.WebBrowser, ByVal img As String) As Byte()

        Dim js As String = "(function() { " +
                            img +
                        " var canvas = document.createElement('canvas');" +
                        " var context = canvas.getContext('2d');" +
                        " canvas.width = img.width; canvas.height = img.height;" +
                        " context.drawImage(img, 0, 0 );" +
                        " var myData = context.getImageData(0, 0, img.width, img.height).data;" +
                        " var bytes = new Uint8Array(img.width * img.height);" +
                        " for (x = 0; x < (img.width * img.height); x++) {" +
                        "    bytes[x]=myData[x*4]; }" +
                        " return ''+img.width+'\t'+img.height+'\t'+btoa(String.fromCharCode.apply(null, new Uint8Array(bytes)));" +
                        " })();"

        ' The script returns "width<TAB>height<TAB>base64"; a null result gives an empty array.
        Dim o As Object = WB.Document.InvokeScript("eval", {js})
        If o Is Nothing Then Return New Byte() {}

        Dim s() As String = o.ToString.Split(ControlChars.Tab)

        Dim B() As Byte = Convert.FromBase64String(s(2))
        ' VB array bounds are inclusive, so this holds B.Length + 4 bytes: the header plus the
        ' pixels.
        Dim bmp(B.Length + 3) As Byte
        Dim w As Integer = Integer.Parse(s(0))
        Dim h As Integer = Integer.Parse(s(1))

        ' Only the low 16 bits of each size are stored. For w = 300, byte 0 is 300 And 255 = 44
        ' and byte 1 is (300 And 65280) / 256 = 1.
        bmp(0) = CByte(w And 255)
        bmp(1) = CByte((w And 65280) / 256)
        bmp(2) = CByte(h And 255)
        bmp(3) = CByte((h And 65280) / 256)
        Buffer.BlockCopy(B, 0, bmp, 4, B.Length)

        Return bmp

    End Function

    ''' <summary>
    ''' Same header and script contract as GetImage8, but keeps all four RGBA bytes per pixel, so
    ''' the data after the header is width * height * 4 bytes.
    ''' </summary>
    Public Function GetImage32(ByVal WB As System.Windows.Forms.WebBrowser, ByVal img As String) As Byte()

        Dim js As String = "(function() { " +
                            img +
                        " var canvas = document.createElement('canvas');" +
                        " var context = canvas.getContext('2d');" +
                        " canvas.width = img.width; canvas.height = img.height;" +
                        " context.drawImage(img, 0, 0 );" +
                        " var myData = context.getImageData(0, 0, img.width, img.height).data;" +
                        " return ''+img.width+'\t'+img.height+'\t'+btoa(String.fromCharCode.apply(null, new Uint8Array(myData)));" +
                        " })();"

        Dim o As Object = WB.Document.InvokeScript("eval", {js})
        If o Is Nothing Then Return New Byte() {}

        Dim s() As String = o.ToString.Split(ControlChars.Tab)

        Dim B() As Byte = Convert.FromBase64String(s(2))
        Dim bmp(B.Length + 3) As Byte
        Dim w As Integer = Integer.Parse(s(0))
        Dim h As Integer = Integer.Parse(s(1))

        bmp(0) = CByte(w And 255)
        bmp(1) = CByte((w And 65280) / 256)
        bmp(2) = CByte(h And 255)
        bmp(3) = CByte((h And 65280) / 256)
        Buffer.BlockCopy(B, 0, bmp, 4, B.Length)

        Return bmp

    End Function


    ''' <summary>
    ''' Single-spec wrapper; returns 0 when found, -2 on timeout.
    ''' </summary>
    Public Function WaitElement(ByVal WB As System.Windows.Forms.WebBrowser,
                                ByVal Element As String,
                       Optional ByVal TimeOutSec As Integer = 20,
                       Optional ByVal InitialSleep As Integer = 500
                       ) As Integer

        Return WaitElements(WB, {Element}, TimeOutSec, InitialSleep)

    End Function

    ''' <summary>
    ''' Each spec is either an element id, or "tag,attribute,value" checked through SelectElement on
    ''' the body; specs with two or more than three parts never match. Returns the index of the
    ''' first matching spec, or -2 when the timeout passes.
    ''' </summary>
    Public Function WaitElements(ByVal WB As System.Windows.Forms.WebBrowser,
                                ByVal Elements() As String,
                       Optional ByVal TimeOutSec As Integer = 20,
                       Optional ByVal InitialSleep As Integer = 500
                       ) As Integer

        'Aspetto che il WebBrowser finisca il caricamento
        'Objeti come il WebBrowser e La schermata di caricamento necessitano del DoEvents per aggiornare lo schermo
        'Di solito si lascia attivo il doEvents in modo da ricevere eventuali click e abort

        Application.DoEvents()
        System.Threading.Thread.Sleep(InitialSleep)
        Application.DoEvents()

        Dim OKElement As Integer = -1
        Dim timeout As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()

        While True
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()

            Dim FoundItems As Boolean = False

            For A As Integer = 0 To Elements.Length - 1
                ' Specs are tested in array order on each pass, so an earlier index wins when
                ' several are present.
                Dim X() As String = Elements(A).Split(","c)
                Try
                    ' Exit While inside the For leaves both loops at once.
                    If X.Length = 1 AndAlso WB.Document.GetElementById(X(0)) IsNot Nothing Then
                        OKElement = A
                        Exit While
                    End If
                    If X.Length = 3 AndAlso SelectElement(WB.Document.Body, X(0), X(1), X(2)) IsNot Nothing Then
                        OKElement = A
                        Exit While
                    End If
                Catch ex As Exception
                    'Se la pagina è NULLA, ci casco 
                End Try
            Next

            If FoundItems Then Exit While

            'Timeout di XX secondi
            If timeout.ElapsedMilliseconds > TimeOutSec * 1000 Then
                ' -2 marks a timeout, while -1 is only the starting value.
                OKElement = -2
                Exit While
            End If

        End While

        ' Called after a match as well as after a timeout, so any loading still under way is
        ' halted.
        WB.Stop()
        timeout.Stop()
        Return OKElement

    End Function
    

    ''' <summary>
    ''' Passes option code 81 with value 3 to SetOption.
    ''' </summary>
    Public Function SupressCookiePersist() As Boolean
        Return SetOption(81, 3)
    End Function

    ''' <summary>
    ''' Passes option code 42 with no value, so a null buffer of length 0 is sent.
    ''' </summary>
    Public Function EndBrowserSession() As Boolean
        Return SetOption(42, Nothing)
    End Function

    ''' <summary>
    ''' Calls InternetSetOption with a null handle. An integer option goes through 4 bytes of COM
    ''' task memory, freed before returning. Returns the API's success flag.
    ''' </summary>
    Private Function SetOption(ByVal settingCode As Int32, _
                               ByVal [option] As Nullable(Of Int32)) As Boolean

        Dim optionPtr As IntPtr = IntPtr.Zero
        Dim optionSize As Int32 = 0
        If [option].HasValue Then

            ' Allocate a new IntPtr to hold the integer option value.
            optionPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(New Int32))

            ' Load the integer option value into the pointer.
            Marshal.WriteInt32(optionPtr, [option].Value)

            ' Set the size of the integer option value in bytes. For 
            ' options that have different types, the option size should 
            ' be set accordingly.
            optionSize = Marshal.SizeOf(New Int32)

        End If

        ' Use the InternetSetOption API call to do the work
        Dim changeOk As Boolean = InternetSetOption(0, _
                                                    settingCode, _
                                                    optionPtr, _
                                                    optionSize)

        ' Check to see if the call was successful
        If Not changeOk Then
            ' On failure an exception is built from the last Win32 error and the debugger breaks
            ' if attached; nothing is thrown, so callers see only False.
            Dim exc As Exception = Marshal.GetExceptionForHR _
                  (Marshal.GetHRForLastWin32Error)
            If Debugger.IsAttached Then Debugger.Break()
        End If

        ' Free the allocated memory
        If Not optionPtr.Equals(IntPtr.Zero) Then
            Marshal.FreeCoTaskMem(optionPtr)
        End If

        Return changeOk

    End Function

    ''' <summary>
    ''' Appends a script element holding ScriptText to the head of the current document, where the
    ''' engine runs it. The page must have a head element.
    ''' </summary>
    Public Sub AddScript(ByVal WB As System.Windows.Forms.WebBrowser, ByVal ScriptText As String)

        Dim ElDoc As HtmlDocument = WB.Document
        Dim headElement As HtmlElement = ElDoc.GetElementsByTagName("head")(0)

        ' Crea l'elemento
        Dim scriptElement As HtmlElement = ElDoc.CreateElement("script")
        scriptElement.SetAttribute("language", "javascript")
        ' The code is passed through the element's text property rather than as a child node.
        scriptElement.SetAttribute("text", ScriptText)

        ' Aggiunge lo script all'head
        headElement.AppendChild(scriptElement)

    End Sub

    ' Signature DLL Import for InternetSetOption

    Private Declare Auto Function InternetSetOption Lib "wininet.dll" _
            (ByVal hInternet As Integer, _
             ByVal dwOption As Integer, _
             ByVal lpBuffer As IntPtr, _
             ByVal dwBufferLength As Integer) As Boolean


End Module
