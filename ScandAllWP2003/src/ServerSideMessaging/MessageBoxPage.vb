Imports System.Web.UI

Namespace ServerSideMessaging
    ''' <summary>
    ''' The example page of SSMessage (MessageBox.aspx): a box with OK and a box with YES and NO. Each
    ''' press shows in its box which event the page received.
    ''' </summary>
    Public Class MessageBoxPage
        Inherits Page

        Protected WithEvents OkBox As SSMessage
        Protected WithEvents YesNoBox As SSMessage

        Private Sub OkBox_OKButtonPressed() Handles OkBox.OKButtonPressed
            OkBox.Message = "OKButtonPressed"
        End Sub

        Private Sub YesNoBox_YESButtonPressed() Handles YesNoBox.YESButtonPressed
            YesNoBox.Message = "YESButtonPressed"
        End Sub

        Private Sub YesNoBox_NOButtonPressed() Handles YesNoBox.NOButtonPressed
            YesNoBox.Message = "NOButtonPressed"
        End Sub
    End Class
End Namespace
