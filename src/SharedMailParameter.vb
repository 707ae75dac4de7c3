' Holds process-wide mail-sending settings in shared fields. For PC mail these are subject, body,
' priority, read-receipt setting and attachments, with a parallel set for mobile mail, plus the
' sending account and two lists of MailInfo queued for sending. Values live for the life of the
' process and are visible to every caller. Nothing here resets them, so a second batch in the same
' process sees the first batch's settings and queued entries unless they are overwritten.
Imports System.Collections.Generic
Public Class SharedMailParameter

    Private Shared _Subject As String     'メール件名
    Private Shared _Body As String        'メール本文
    ''' <summary>
    ''' Priority is stored as free text with no check on its value.
    ''' </summary>
    Private Shared _Priority As String    '優先度
    Private Shared _DispositionNotification As String '開封通知
    ''' <summary>
    ''' Attachment lists start as Nothing, so callers must assign a list before adding to it. The
    ''' getter hands out the stored reference, and changes made through it alter the shared list.
    ''' </summary>
    Private Shared _Attachements As List(Of String)
    ''' <summary>
    ''' Both queues are created when the class is first used and grow only through the Add methods;
    ''' no member here removes entries.
    ''' </summary>
    Private Shared mailInfoCollection As New List(Of MailInfo)
    Private Shared mobileMailInfoCollection As New List(Of MailInfo)

    '2012-2-28 Add Mobile MailInfo Start
    Private Shared _Subject_Mobile As String     'メール件名
    Private Shared _Body_Mobile As String        'メール本文
    Private Shared _Priority_Mobile As String    '優先度
    Private Shared _DispositionNotification_Mobile As String '開封通知
    Private Shared _Attachements_Mobile As List(Of String)
    ''' <summary>
    ''' A single account value with no default instance; it stays Nothing until assigned.
    ''' </summary>
    Private Shared _mailAccountInfo As MailAccountInfo
    '2012-2-28 Add Mobile MailInfo End


    '2012-2-28 Add Mobile MailInfo Setter/Getter Start
    ''' <summary>
    ''' PC件名
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property Subject() As String
        Get
            Return _Subject
        End Get
        Set(ByVal value As String)
            ' Leading and trailing whitespace is stripped on store, and assigning Nothing throws
            ' NullReferenceException from Trim. The body, by contrast, is stored untouched.
            _Subject = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' PC本文
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property Body() As String
        Get
            Return _Body
        End Get
        Set(ByVal value As String)
            _Body = value
        End Set
    End Property

    ''' <summary>
    ''' PC優先度
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property Priority() As String
        Get
            Return _Priority
        End Get
        Set(ByVal value As String)
            _Priority = value
        End Set
    End Property

    ''' <summary>
    ''' POP開封通知
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property DispositionNotification() As String
        Get
            Return _DispositionNotification
        End Get
        Set(ByVal value As String)
            _DispositionNotification = value
        End Set
    End Property

    ''' <summary>
    ''' PC添付ファイル
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property Attachements() As List(Of String)
        Get
            Return _Attachements
        End Get
        Set(ByVal value As List(Of String))
            _Attachements = value
        End Set
    End Property

    Public Shared Sub AddPCSendList(ByVal mailInfo As MailInfo)
        ' Appends without a duplicate check, so adding the same MailInfo twice queues it twice and
        ' counts it twice in GetTotalSendCount.
        mailInfoCollection.Add(mailInfo)
    End Sub

    Public Shared Function GetAll() As List(Of MailInfo)
        ' Returns the live list, not a copy, so callers that modify it change the queue itself.
        Return mailInfoCollection
    End Function

    ''' <summary>
    ''' 携帯件名
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property Subject_Mobile() As String
        Get
            Return _Subject_Mobile
        End Get
        Set(ByVal value As String)
            ' Same trimming rule as the PC subject, including the throw on Nothing.
            _Subject_Mobile = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' 携帯本文
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property Body_Mobile() As String
        Get
            Return _Body_Mobile
        End Get
        Set(ByVal value As String)
            _Body_Mobile = value
        End Set
    End Property

    ''' <summary>
    ''' 携帯優先度
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property Priority_Mobile() As String
        Get
            Return _Priority_Mobile
        End Get
        Set(ByVal value As String)
            _Priority_Mobile = value
        End Set
    End Property

    ''' <summary>
    ''' 携帯開封通知
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property DispositionNotification_Mobile() As String
        Get
            Return _DispositionNotification_Mobile
        End Get
        Set(ByVal value As String)
            _DispositionNotification_Mobile = value
        End Set
    End Property

    ''' <summary>
    ''' 携帯添付ファイル
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property Attachements_Mobile() As List(Of String)
        Get
            Return _Attachements_Mobile
        End Get
        Set(ByVal value As List(Of String))
            _Attachements_Mobile = value
        End Set
    End Property

    ''' <summary>
    ''' 送信アカウント
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property MailAccountInfo() As MailAccountInfo
        Get
            Return _mailAccountInfo
        End Get
        Set(ByVal value As MailAccountInfo)
            _mailAccountInfo = value
        End Set
    End Property

    Public Shared Sub AddMobileSendList(ByVal mailInfo As MailInfo)
        mobileMailInfoCollection.Add(mailInfo)
    End Sub

    Public Shared Function GetMobileAll() As List(Of MailInfo)
        ' Like GetAll, returns the live mobile queue rather than a copy.
        Return mobileMailInfoCollection
    End Function

    '2012-2-28 Add Mobile MailInfo Setter/Getter End

    Public Shared Function GetTotalSendCount() As Integer
        ' Sums the sizes of the two queues; for example, 3 PC entries and 2 mobile entries give 5.
        Dim total As Integer = 0
        total = mailInfoCollection.Count
        total = total + mobileMailInfoCollection.Count
        Return total
    End Function
End Class
