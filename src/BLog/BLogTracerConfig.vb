' Holds the settings WriteLog reads to choose destinations and file locations for each record.
Imports EllaNix.BMail

Namespace BLog
Public Class BLogTracerConfig

    ''' <summary>
    ''' Threshold for CheckLevelLog; calls whose LevelLog is below it are skipped.
    ''' </summary>
    Public Property Levellog As Integer = 0

    Public Property WriteOnEventLog As Boolean = False

    Public Property WriteOnFile As Boolean = True
    Public Property WriteOnlyEvents As Boolean = False
    Public Property PathFileEvents As String = "Log"
    Public Property FileEvents As String = "EllaNixFramework_Events.log"
    Public Property PathFileErrors As String = "Log"
    Public Property FileErrors As String = "EllaNixFramework_Errors.log"

    Public Property SendMailOnErrors As Boolean = False
    Public Property OggettoEmail As String = "EllaNixFramework"

    ''' <summary>
    ''' Stays Nothing unless set, so turning on SendMailOnErrors alone yields a failed-mail
    ''' exception on each error.
    ''' </summary>
    Public Property SenderMailConfig As BSenderMailConfig = Nothing

End Class
End Namespace
