Imports ScandAllWPS.ServerSideMessaging

' Code of SSMessage.aspx: each button's event shows which button was pressed.
Public Class SSMessagePage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The handlers below are wired to the box's events through Handles. Each one sets the text and
    ''' the buttons shown on the next response, so a press of YES or NO leads to OK, and OK leads
    ''' back to YES and NO.
    ''' </summary>
    Protected WithEvents Box As SSMessage

    Private Sub Box_YESButtonPressed() Handles Box.YESButtonPressed
        Box.Message = "YES pressed: the pages are kept."
        Box.ButtonType = enButtonType.OK
    End Sub

    Private Sub Box_NOButtonPressed() Handles Box.NOButtonPressed
        Box.Message = "NO pressed: the pages are discarded."
        Box.ButtonType = enButtonType.OK
    End Sub

    ''' <summary>
    ''' OK is shown only after YES or NO. This handler restores the question and the two-button
    ''' choice.
    ''' </summary>
    Private Sub Box_OKButtonPressed() Handles Box.OKButtonPressed
        Box.Message = "OK pressed. Keep the scanned pages?"
        Box.ButtonType = enButtonType.YESNO
    End Sub
End Class
