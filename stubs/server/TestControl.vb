' Stand-in test control (host stub.control, called only by tests, never by the program):
' /credit?amount=N sets the billing credit the billing stand-in answers with (default 0, unpaid).
Friend Module TestControl
    Friend Function SetCredit(ByVal req As Request) As Answer
        Catalogue.Credit = Long.Parse(req.Param("amount"))
        Return New Answer("[credit=" & Catalogue.Credit & "]", "text/plain")
    End Function
End Module
