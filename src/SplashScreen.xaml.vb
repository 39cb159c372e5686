' Fills the version text block on initialization, showing major.minor, then the build as a letter,
' then the revision.
Partial Public Class SplashScreen

    Private Sub SplashScreen_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        VersionTxBl.Text = "Version " & My.Application.Info.Version.Major.ToString() + "."c + My.Application.Info.Version.Minor.ToString() + ChrW(96 + My.Application.Info.Version.Build).ToString() + My.Application.Info.Version.Revision.ToString()
    End Sub
End Class
