''' <summary>
''' The log that R_Sender writes to. The program that uses this library configures log4net.
''' </summary>
Public Class EmailEngineLogger
    Public Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(GetType(EmailEngineLogger))
End Class
