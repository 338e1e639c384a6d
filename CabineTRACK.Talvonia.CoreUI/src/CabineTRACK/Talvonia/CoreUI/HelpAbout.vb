Namespace CabineTRACK.Talvonia.CoreUI

Module HelpAbout

    ''' <summary>
    ''' Help > About: the program's title, version and maker, from its assembly.
    ''' </summary>
    Sub ShowHelpAbout()
        With My.Application.Info
            MessageBox.Show(String.Format("{0}{1}Version {2}{1}{3}", .Title, vbCrLf, .Version, .CompanyName),
                            "About " & .Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End With
    End Sub

End Module

End Namespace
