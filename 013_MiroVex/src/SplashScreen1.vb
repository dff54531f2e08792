Partial Public NotInheritable Class SplashScreen1

    ''' <summary>
    ''' Version.Text must keep its {0}.{1:00} placeholders; version 2.5 displays as "Version 2.05".
    ''' </summary>
    Private Sub SplashScreen1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Set the title of the application.
        If My.Application.Info.Title <> "" Then
            ApplicationTitle.Text = My.Application.Info.Title
        Else
            ' An empty Title falls back to the assembly name, without any extension.
            ApplicationTitle.Text = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If

        ' Format the version information using the text set into the Version control at design time as the
        '  formatting string.  This allows for effective localization if desired.
        Version.Text = System.String.Format(Version.Text, My.Application.Info.Version.Major, My.Application.Info.Version.Minor)

        ' Copyright info
        Copyright.Text = My.Application.Info.Copyright

    End Sub

End Class
