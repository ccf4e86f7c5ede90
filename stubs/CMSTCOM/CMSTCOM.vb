' Stand-in for CMSTCOM, the PBX status server's COM library, which can't be had here.
' It holds only what UnifiedDirectory.StatusServer calls, so that the library builds.
Public Class CCMSTAT
    Private _Server As String = ""
    Public Event StatusStation(ByVal Station As CSTSTATION)
    Public ReadOnly Property Connected() As Boolean
        Get
            Return _Server <> ""
        End Get
    End Property
    Public Sub Connect(ByVal Server As String)
        _Server = If(Server, "")
    End Sub
    Public Sub GetStatus(ByVal Extension As String)
        Dim S As New CSTSTATION
        S.Station = Extension
        RaiseEvent StatusStation(S)
    End Sub
End Class

Public Class CSTSTATION
    Public Station As String = ""
End Class
