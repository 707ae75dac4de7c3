Imports System.Security

''' <summary>The XML files that the calling program writes beside EachSender before it starts it.</summary>
Public Module Lists

    ''' <summary>
    ''' SecurityElement.Escape turns &lt;, &gt;, &amp;, " and ' into entities, so "A&amp;B" becomes
    ''' "A&amp;amp;B". Nothing is taken as "" first.
    ''' </summary>
    Private Function E(ByVal value As String) As String
        Return SecurityElement.Escape(If(value, ""))
    End Function

    ''' <summary>The MailInfo table: the mail and the sending account.</summary>
    Public Function MailInfoTable(ByVal smtpPort As Integer, Optional ByVal subject As String = "ご案内",
                             Optional ByVal body As String = "本文", Optional ByVal auth As Integer = 0,
                             Optional ByVal popPort As Integer = 110, Optional ByVal attachments As String = "",
                             Optional ByVal notification As String = "0", Optional ByVal email As String = "sales@example.com",
                             Optional ByVal smtp As String = "127.0.0.1") As String
        ' Only subject, body and attachments pass through E. Notification, email and smtp go in as
        ' given, so they must hold no XML markup characters. The sender name, account, POP3 host
        ' and priority are fixed, and BulkMailTests reads サンプル不動産 and the email back from the
        ' receipt header.
        Return "<MailInfo><Subject>" & E(subject) & "</Subject><Body>" & E(body) & "</Body><Priority>3</Priority>" &
               "<DispositionNotification>" & notification & "</DispositionNotification><Attachements>" & E(attachments) & "</Attachements>" &
               "<MailUser>サンプル不動産</MailUser><MailEmail>" & email & "</MailEmail><MailAccount>sales</MailAccount>" &
               "<MailPassword>secret</MailPassword><MailSmtp>" & smtp & "</MailSmtp><MailSmtpPortNo>" & smtpPort & "</MailSmtpPortNo>" &
               "<MailPop3>127.0.0.1</MailPop3><MailPop3PortNo>" & popPort & "</MailPop3PortNo>" &
               "<MailSmtpAttestation>" & auth & "</MailSmtpAttestation><MailSmtpAttestationAccount></MailSmtpAttestationAccount>" &
               "<MailSmtpAttestationPassword></MailSmtpAttestationPassword><MailAccountId>1</MailAccountId><Sender>サンプル不動産</Sender></MailInfo>"
    End Function

    ''' <summary>One CustMailList row: one address of one customer.</summary>
    Public Function Customer(ByVal no As Integer, ByVal name As String, ByVal address As String, Optional ByVal person As String = "鈴木") As String
        ' Name and person are escaped, but the address is not. Several rows with the same number
        ' are several addresses of one customer, which is how BulkMailTests uses them.
        Return "<CustMailList><CustNo>" & no & "</CustNo><CustName>" & E(name) & "</CustName><PersonCharge>" & E(person) &
               "</PersonCharge><CustOffice></CustOffice><CustSection></CustSection><CustPost></CustPost><Address>" & address & "</Address></CustMailList>"
    End Function

    ''' <summary>
    ''' Joins the tables in argument order under a NewDataSet root with a standalone declaration.
    ''' This is the shape DataSet.WriteXml gives a DataSet with its default name and no schema.
    ''' </summary>
    Public Function DataSet(ByVal ParamArray tables() As String) As String
        Return "<?xml version=""1.0"" standalone=""yes""?>" & vbLf & "<NewDataSet>" & String.Concat(tables) & "</NewDataSet>" & vbLf
    End Function

    ''' <summary>A CustSendResultList row of SendResultList.xml.</summary>
    Public Function SendResult(ByVal no As Integer, ByVal type As Integer, ByVal history As String,
                               Optional ByVal obiDate As String = "", Optional ByVal zumenDate As String = "",
                               Optional ByVal changeCount As String = "", Optional ByVal changeFlag As String = "0") As String
        ' CustCode and CustName come from the number, so 3 gives C3 and 顧客3. Only history is
        ' escaped; the date and count arguments go in raw and stay empty when left out.
        Return "<CustSendResultList><CustNo>" & no & "</CustNo><SendResultType>" & type & "</SendResultType><CustCode>C" & no &
               "</CustCode><CustName>顧客" & no & "</CustName><HopeNum>1</HopeNum><Rank>A</Rank><IsGuide>1</IsGuide><IsReSend>0</IsReSend>" &
               "<ChangeCount>" & changeCount & "</ChangeCount><IsChangeFlag>" & changeFlag & "</IsChangeFlag><ObiDate>" & obiDate &
               "</ObiDate><GenshiDate></GenshiDate><ZumenDate>" & zumenDate & "</ZumenDate><MadoriDate></MadoriDate><PhotoDate></PhotoDate>" &
               "<MapDate></MapDate><IsSyodan>1</IsSyodan><IsSeiyaku>0</IsSeiyaku><IsHeyadame>0</IsHeyadame><Employment></Employment>" &
               "<DepartmentName></DepartmentName><CustHistory>" & E(history) & "</CustHistory></CustSendResultList>"
    End Function

    ''' <summary>The Stock row of SendResultList.xml: the property that was matched.</summary>
    Public Function Stock(ByVal no As Integer, ByVal actionLogType As Integer) As String
        ' Only the stock number, its S-prefixed code and ActionLogType vary. The rest describes
        ' the same property every time.
        Return "<Stock><StockNo>" & no & "</StockNo><StockClass>1</StockClass><StockName>サンプルマンション</StockName><Address>東京都</Address>" &
               "<Area>50</Area><Price>120000</Price><Trader>業者</Trader><TraderTel>03-0000-0000</TraderTel><Feature>駅近</Feature>" &
               "<StockCode>S" & no & "</StockCode><Syougaku></Syougaku><Chuugaku></Chuugaku><JpDate></JpDate><AdDate></AdDate>" &
               "<OwnerName>大家</OwnerName><OwnerTel></OwnerTel><Point>4.5</Point><ActionLogType>" & actionLogType & "</ActionLogType></Stock>"
    End Function
End Module
