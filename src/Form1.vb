''' <summary>
''' On load, prepares WebBrowser1 through InitIE11 and shows any error text it returns.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim msg As String = InitIE11(WebBrowser1)
        If msg <> "" Then MessageBox.Show(msg)
    End Sub

End Class
