' Displays the send outcome of each PC and mobile mail entry, lets the user filter it by status
' with radio buttons, and highlights the status keywords by color. The constructor seeds the full
' text with the passed message and connects all four radio buttons to one handler. Load reads the
' shared mail lists and builds the all, OK, NG and unsent texts. It then shows and colors the full
' text and logs how many sends succeeded. Closing appends any NG and unsent lines to a log file
' and disconnects the handlers.
Imports System
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Dart.PowerTCP.SecureMail

Public Class frmSendMailResult

    ''' <summary>
    ''' Holds every result line, starting with the constructor message. The three fields below hold
    ''' only the OK, NG or unsent lines; they begin as Nothing, which VB concatenation treats as an
    ''' empty string.
    ''' </summary>
    Private sendResult As String
    Private okResult As String
    Private ngResult As String
    Private noneResult As String

    Public Sub New(ByVal msg As String)
        MyBase.New()

        ' この呼び出しは、Windows フォーム デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.sendResult = msg
        ' One handler serves all four buttons and tells them apart by reference; FormClosing
        ' removes the same four subscriptions.
        AddHandler rbnAll.CheckedChanged, AddressOf SendResultRadioButton_CheckedChanged
        AddHandler rbnOK.CheckedChanged, AddressOf SendResultRadioButton_CheckedChanged
        AddHandler rbnNG.CheckedChanged, AddressOf SendResultRadioButton_CheckedChanged
        AddHandler rbnNone.CheckedChanged, AddressOf SendResultRadioButton_CheckedChanged

    End Sub

    Private Sub frmSendMailResult_Load(ByVal sender As System.Object, _
                                       ByVal e As System.EventArgs) Handles MyBase.Load

        'SharedMailParameterクラスからメール情報群を取得
        Dim pcMailData As List(Of MailInfo) = SharedMailParameter.GetAll()
        'SharedMailParameterクラスから携帯電話メール情報群を取得
        Dim mbMailData As List(Of MailInfo) = SharedMailParameter.GetMobileAll()

        ' Only OK entries are counted; NG and unsent entries are not included in the logged
        ' totals.
        Dim PcCount As Integer = 0
        Dim mbCount As Integer = 0

        For Each info As MailInfo In pcMailData
            Select Case info.Status
                ' Unsent entries have no stored result, so a line is built here. It ends with the
                ' 未送信 keyword that SetRichTextBoxColor later paints green.
                Case MailInfo.SendStatus.None
                    Dim msg As String = Now.ToString _
                        + " [PC] 顧客番号" + CStr(info.CustNo) + " " + info.CustName + _
                        "様：未送信" + vbCrLf

                    sendResult = sendResult + msg
                    noneResult = noneResult + msg
                Case MailInfo.SendStatus.OK
                    ' OK and NG lines use info.SendResult verbatim, so their coloring depends on
                    ' that text containing the matching keyword.
                    sendResult = sendResult + info.SendResult + vbCrLf
                    okResult = okResult + info.SendResult + vbCrLf
                    PcCount += 1
                Case MailInfo.SendStatus.NG
                    sendResult = sendResult + info.SendResult + vbCrLf
                    ngResult = ngResult + info.SendResult + vbCrLf
            End Select


            ' Every entry is debug-logged whatever its status, including statuses that matched no
            ' case above.
            Logger.LogWrite(Now.ToString _
                            + " [PC] 顧客番号" + CStr(info.CustNo) + " " + info.CustName + _
                            "様:状態" + CStr(info.Status), Logger.MessageType.Debug, Nothing)
        Next
        ' Mirrors the PC loop, but tags lines [携帯] and counts successes into mbCount.
        For Each info As MailInfo In mbMailData
            Select Case info.Status
                Case MailInfo.SendStatus.None
                    Dim msg As String = Now.ToString _
                        + " [携帯] 顧客番号" + CStr(info.CustNo) + " " + info.CustName + _
                        "様：未送信" + vbCrLf

                    sendResult = sendResult + msg
                    noneResult = noneResult + msg
                Case MailInfo.SendStatus.OK
                    sendResult = sendResult + info.SendResult + vbCrLf
                    okResult = okResult + info.SendResult + vbCrLf
                    mbCount += 1
                Case MailInfo.SendStatus.NG
                    sendResult = sendResult + info.SendResult + vbCrLf
                    ngResult = ngResult + info.SendResult + vbCrLf
            End Select


            Logger.LogWrite(Now.ToString _
                            + "[携帯] 顧客番号" + CStr(info.CustNo) + " " + info.CustName + _
                            "様:状態" + CStr(info.Status), Logger.MessageType.Debug, Nothing)
        Next

        ' The text must be set before coloring, because match indexes refer to the current text
        ' and assigning Text drops earlier formatting.
        rtbResult.Text = sendResult
        SetRichTextBoxColor(MailInfo.SendStatus.OK, "メール送信完了")
        SetRichTextBoxColor(MailInfo.SendStatus.NG, "メール送信失敗")
        SetRichTextBoxColor(MailInfo.SendStatus.None, "未送信")

        ' For example, 3 OK PC entries and 1 OK mobile entry give "[PC送信人数]3人[携帯送信人数]1人".
        Dim DBdreamMsg As String = "[PC送信人数]" + CStr(PcCount) + "人" _
                                   + "[携帯送信人数]" + CStr(mbCount) + "人"

        DBdreamLog.DreamLogWrite(DBdreamMsg)
    End Sub

    Private Sub frmSendMailResult_FormClosing(ByVal sender As Object, _
                                              ByVal e As System.Windows.Forms.FormClosingEventArgs) _
                                              Handles MyBase.FormClosing
        ' VB compares Nothing as equal to an empty string, so the file is written only when at
        ' least one NG or unsent line exists.
        If ngResult <> String.Empty Or noneResult <> String.Empty Then
            Dim path As String = Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") _
                                 + "EachSender_SendMailResult.log"
            ' NG lines come before unsent lines in the written log.
            Dim log As String = ngResult + noneResult
            CreateLogFile(path, log)
        End If

        RemoveHandler rbnAll.CheckedChanged, AddressOf SendResultRadioButton_CheckedChanged
        RemoveHandler rbnOK.CheckedChanged, AddressOf SendResultRadioButton_CheckedChanged
        RemoveHandler rbnNG.CheckedChanged, AddressOf SendResultRadioButton_CheckedChanged
        RemoveHandler rbnNone.CheckedChanged, AddressOf SendResultRadioButton_CheckedChanged
    End Sub

    Private Function CreateLogFile(ByVal path As String, _
                           ByVal log As String) As Boolean

        ' Opens in append mode with code page 932, creating the file if absent, so each close adds
        ' to earlier runs.
        Using sw As StreamWriter = New StreamWriter(path, True, Encoding.GetEncoding(932))
            sw.WriteLine(log)
            sw.Flush()
        End Using
    End Function


    Private Sub SendResultRadioButton_CheckedChanged(ByVal sender As Object, _
                                                     ByVal e As EventArgs)
        Dim rbn As RadioButton = CType(sender, RadioButton)

        ' CheckedChanged fires both on the button losing its check and on the one gaining it; only
        ' the newly checked button redraws.
        If rbn.Checked Then
            ' Select Case True runs the first case whose reference comparison is True.
            Select Case True
                Case rbn Is rbnAll
                    rtbResult.Text = sendResult
                    SetRichTextBoxColor(MailInfo.SendStatus.OK, "メール送信完了")
                    SetRichTextBoxColor(MailInfo.SendStatus.NG, "メール送信失敗")
                    SetRichTextBoxColor(MailInfo.SendStatus.None, "未送信")

                Case rbn Is rbnOK
                    rtbResult.Text = okResult
                    SetRichTextBoxColor(MailInfo.SendStatus.OK, "メール送信完了")

                Case rbn Is rbnNG
                    rtbResult.Text = ngResult
                    SetRichTextBoxColor(MailInfo.SendStatus.NG, "メール送信失敗")

                Case rbn Is rbnNone
                    rtbResult.Text = noneResult
                    SetRichTextBoxColor(MailInfo.SendStatus.None, "未送信")
            End Select
        End If
    End Sub

    ''' <summary>
    ''' RichTextBoxコントロールの文字色・太字を設定する
    ''' </summary>
    ''' <param name="status">状態</param>
    ''' <param name="pattern">検索パターン</param>
    ''' <remarks></remarks>
    Private Sub SetRichTextBoxColor(ByVal status As MailInfo.SendStatus, _
                                    ByVal pattern As String)
        ' If the status matches no case, the color stays the empty default Color.
        Dim fontColor As Color = New Color
        Select Case status
            Case MailInfo.SendStatus.None
                fontColor = Color.Green
            Case MailInfo.SendStatus.OK
                fontColor = Color.Blue
            Case MailInfo.SendStatus.NG
                fontColor = Color.Red
        End Select

        ' 正規表現オブジェクトを作成
        Dim rex As Regex = New Regex(pattern, RegexOptions.IgnoreCase)
        ' 検索
        Dim mc As MatchCollection = rex.Matches(rtbResult.Text)
        Dim len As Integer
        Dim sp As Integer
        Dim m As Match

        ' Each match is selected and restyled in place. For example, a keyword at index 20 with
        ' length 6 selects characters 20 through 25.
        For Each m In mc
            sp = m.Index
            len = m.Length

            rtbResult.Select(sp, len)
            rtbResult.SelectionColor = fontColor
            ' The new font keeps the selection's family and size but replaces its style with Bold
            ' alone.
            rtbResult.SelectionFont = New Font(rtbResult.SelectionFont.FontFamily, _
                                               rtbResult.SelectionFont.Size, FontStyle.Bold)
        Next
    End Sub
End Class
