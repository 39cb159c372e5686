Public Class SplashScreen

    ''' <summary>
    ''' Build 1 shows as "a", so version 2.5, build 3, revision 7 reads "Version 2.5c7".
    ''' </summary>
    Private Sub SplashScreen_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Formatta il numero di versione da mostrare:
        Me.VersionTxBl.Text = "Version " & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & ChrW(96 + My.Application.Info.Version.Build).ToString & My.Application.Info.Version.Revision.ToString
    End Sub
End Class
