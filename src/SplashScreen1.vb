''' <summary>
''' Window that the login methods show as a wait indicator while the license request runs; its event
''' handlers here do nothing.
''' </summary>
Public NotInheritable Class SplashScreen1

#Region "ヘルパー関数"



    Private Sub SplashScreen1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub ApplicationTitle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub MainLayoutPanel_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub
#End Region

End Class
