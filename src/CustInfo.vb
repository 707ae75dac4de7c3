''' <summary>
''' Plain data holder keyed by customer number, with a reception history and seven last-send-day
''' values, all kept as strings and never parsed or validated.
''' </summary>
Public Class CustInfo

    Public Property CustNo As Long
    Public Property ReceptionHistory As String
    Public Property LastMailSendDay As String
    Public Property LastObiSendDay As String
    Public Property LastZumenSendDay As String
    Public Property LastGenshiSendDay As String
    Public Property LastMadoriSendDay As String
    Public Property LastPhotoSendDay As String
    Public Property LastMapSendDay As String

End Class
