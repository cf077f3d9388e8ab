' Stand-in for the main program that an update installs: it only shows a small window with its file version.
Module Program
    Sub Main()
        Dim version As String = FileVersionInfo.GetVersionInfo(Application.ExecutablePath).FileVersion
        Dim window As New Form() With {.Text = "Main program stand-in", .Width = 320, .Height = 100}
        window.Controls.Add(New Label() With {.Dock = DockStyle.Fill, .Text = "Stand-in for the main program, file version " & version})
        Application.Run(window)
    End Sub
End Module
