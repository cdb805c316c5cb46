''' <summary>
''' Subscribes to its base class's Load event with an empty handler, so loading adds no behaviour.
''' </summary>
Public Class progress

    Private Sub progress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
