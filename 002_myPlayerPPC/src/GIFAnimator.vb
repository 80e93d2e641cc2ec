Friend Class GIFAnimator
    Friend Event ErrorMessage(ByVal sender As Object, ByVal msg As String)

    Friend Sub startAnimation(ByVal panel As Panel, ByVal msg As String, ByVal img As Image, ByVal size As Integer, ByVal interval As Integer, ByVal duration As Integer, ByVal width As Integer, ByVal height As Integer)
    End Sub

    Friend Sub stopAnimation()
    End Sub
End Class
