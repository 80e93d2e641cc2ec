''' <summary>
''' A worker the form can tell to stop. The form keeps one in aThread and sets terminate to end
''' it; the worker checks the flag between steps.
''' </summary>
Friend Class ActiveThread
    Friend terminate As Boolean = False
End Class
