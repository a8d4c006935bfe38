Imports System.Text.RegularExpressions

''' <summary>
''' The help window. It shows the help file's text, read-only, and brings the section of the
''' anchor after "#" in the file name into view.
''' </summary>
Friend Class InfoForm
    Inherits Form

    Private ReadOnly Viewer As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}

    Public Sub New(ByVal plugin As UCCNCplugin)
        Text = plugin._pluginname & " help"
        Width = 640
        Height = 480
        Controls.Add(Viewer)
    End Sub

    ''' <summary>
    ''' file is the help file's path, optionally followed by "#" and the name of an anchor.
    ''' </summary>
    Public Sub SetInfo(ByVal file As String)
        Dim anchor As String = ""
        If file.Contains("#") Then
            anchor = file.Substring(file.IndexOf("#") + 1)
            file = file.Substring(0, file.IndexOf("#"))
        End If
        Dim page As String = If(IO.File.Exists(file), IO.File.ReadAllText(file), "Help file not found: " & file).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        ' The page starts after the MIME headers of the .mht file.
        If page.Contains(vbCrLf & vbCrLf) Then page = page.Substring(page.IndexOf(vbCrLf & vbCrLf) + 4)
        Dim at As Integer = If(anchor = "", -1, page.IndexOf("name=""" & anchor & """"))
        Viewer.Text = PlainText(page)
        Viewer.SelectionStart = If(at < 0, 0, PlainText(page.Substring(0, page.LastIndexOf("<", at))).Length)
        Viewer.SelectionLength = 0
        Viewer.ScrollToCaret()
    End Sub

    Private Shared Function PlainText(ByVal html As String) As String
        Return Regex.Replace(html, "<[^>]*>", "").Replace("&amp;", "&")
    End Function
End Class
