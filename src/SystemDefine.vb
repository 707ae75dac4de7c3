''' <summary>
''' Constants for the program's database file paths and password, lock file name, mail folder and
''' subfolder names, PC, mobile and send-result XML file names, and send log name; the paths are
''' relative and carry no base directory.
''' </summary>
Public Class SystemDefine
    Public Const DATABASE_PASSWORD As String = "<DATABASE_PASSWORD>"
    Public Const PROGRE_DATASOURCE As String = "db\C7ProDB.mdb"
    Public Const MAIL_DATASOURCE As String = "db\C7ProMailDB.mdb"
    Public Const LOCK_FILE As String = "eachsenderlock"
    Public Const MAIL_DIR As String = "mail"
    Public Const SEND_MAIL_DIR As String = "送信済フォルダ"
    Public Const NON_SEND_DIR As String = "未送信フォルダ"
    Public Const PC_SEND_FILE As String = "PCSendMailList.xml"
    Public Const MOBILE_SEND_FILE As String = "MobileSendMailList.xml"
    Public Const SEND_RESULT_FILE As String = "SendResultList.xml"
    Public Const SEND_MAIL_LOG As String = "SendMail.log"
End Class
