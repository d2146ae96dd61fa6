' Times the span between StartCrono and StopCrono and exposes it as Result, which stays a zero
' TimeSpan until StopCrono has run.
Namespace BUtility


Public Class BCrono
    Private Inizio As New Date()
    Private Durata As New TimeSpan()
    Public ReadOnly Property Result() As TimeSpan
        Get
            Return Durata
        End Get
    End Property
    Public Sub StartCrono()
        'Forzo il garbage-collector per disallocare le risorse non utilizzate 
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
        Inizio = Date.Now
    End Sub

    Public Sub StopCrono()
        Durata = Date.Now.Subtract(Inizio)
    End Sub
End Class
End Namespace
