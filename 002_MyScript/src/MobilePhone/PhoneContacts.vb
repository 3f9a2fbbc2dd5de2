' Models the phone's contacts as events plus a little state. Incoming calls and texts arrive
' through recieveCall and recieveMessage; texts are appended to Inbox, and both methods raise
' ContactEvent. CallNumber starts an outgoing call: it resets CALL_SUB_TASK, stores the dialled
' string and its keypad-digit form, then raises OutgoingCall, so that state is already set when
' handlers run.
Imports System.Collections.ObjectModel
Imports GTA
Imports GTA.Native

Namespace MobilePhone
    ''' <summary>
    ''' 手机联系人相关功能
    ''' 最后更新时间：2016年4月1日23:04:21
    ''' </summary>
    Public Class PhoneContacts

        ''' <summary>
        ''' 手机联系人事件
        ''' </summary>
        ''' <param name="EventType">事件类型</param>
        ''' <param name="Sender">发送者</param>
        ''' <param name="Message">内容</param>
        Public Event ContactEvent(ByVal EventType As ContactEventType, ByVal Sender As String, ByVal Message As String)

        ''' <summary>
        ''' 联系人的事件类型
        ''' </summary>
        Public Enum ContactEventType As Integer
            IncomingCall = 1                '有电话打来
            IncomingSMS = 2                 '有短信
            OutgoingCall = 3                '呼叫
            OutgoingSMS = 4                 '发送短信
        End Enum
        ''' <summary>
        ''' 发送事件
        ''' <param name="EventType">事件类型</param>
        ''' <param name="sender">发送者</param>
        ''' <param name="Message">单信内容</param>
        ''' </summary>
        Private Sub sendEvents(ByVal EventType As ContactEventType, ByVal sender As String, ByVal Message As String)
            RaiseEvent ContactEvent(EventType, sender, Message)
        End Sub

        ''' <summary>
        ''' 接到一个电话
        ''' </summary>
        ''' <param name="Caller">电话号码</param>
        Public Sub recieveCall(ByVal Caller As String)
            ' Nothing is stored for a call: the caller's number becomes the event sender and the
            ' message is empty.
            sendEvents(ContactEventType.IncomingCall, Caller, "")
        End Sub
        ''' <summary>
        ''' 手机收到短信
        ''' </summary>
        ''' <param name="Sender">来自谁</param>
        ''' <param name="Message">短信内容</param>
        ''' <param name="ClearInbox">是否清空收件箱</param>
        Public Sub recieveMessage(ByVal Sender As String, ByVal Message As String, Optional ByVal ClearInbox As Boolean = False, _
                           Optional ByVal AutoLoadMessage As Boolean = False)
            ' Clearing happens before the add, so with ClearInbox set the new text is the only
            ' item left.
            If ClearInbox = True Then         '清空收件箱
                Inbox.Clear()
            End If
            Inbox.Add(New SMS(Sender, Message, ""))
            ' Inbox is updated before the event, so handlers already find the new message in it.
            sendEvents(ContactEventType.IncomingSMS, Sender, Message)
        End Sub
        Public Sub inviteFriends()

        End Sub
        ''' <summary>
        ''' 呼叫过来的号码
        ''' </summary>
        Public Property NUMBER_ARRAY As Char()
        Public Property CALL_SUB_TASK As Integer = 0
        ''' <summary>
        ''' 拨打电话（此函数只前往拨打电话的子程序）
        ''' </summary>
        ''' <param name="CallingNumber">对方的电话号码</param>
        Public Sub CallNumber(ByVal CallingNumber As String)
            ' PEER_NUMBER keeps the raw dialled string while NUMBER_ARRAY holds its keypad form.
            ' The event is raised last and carries the raw string with "phone" as sender.
            Me.CALL_SUB_TASK = 0                                '初始化子程序
            Me.NUMBER_ARRAY = mobilizeNumber(CallingNumber)     '把号码（可能含有英文）转化成数字
            Me.PEER_NUMBER = CallingNumber
            sendEvents(ContactEventType.OutgoingCall, "phone", CallingNumber)
        End Sub
        ''' <summary>
        ''' 把号码（可能含有英文）转化成数字
        ''' </summary>
        ''' <param name="Number">号码</param>
        ''' <returns>只含有数字的char数组</returns>
        Private Function mobilizeNumber(ByVal Number As String) As Char()
            ' ToCharArray returns a new array, so the input string is left unchanged. A Nothing
            ' number throws NullReferenceException here, and an empty one yields an empty array.
            Dim arr() As Char = Number.ToCharArray
            Dim i As Integer = 0
            ' i is kept in step with the For Each position so letters are replaced in place, and
            ' the result always has the same length as the input.
            For Each c As Char In arr
                If IsNumeric(c) = False Then                        '如果不是数字
                    ' Only uppercase A to Y become keypad digits, grouped as on a phone keypad
                    ' with PQRS on 7 and WXY on 9; lowercase letters and other characters pass
                    ' through. For example "555CALL" becomes "5552255".
                    If Asc(c) >= Asc("A") And Asc(c) <= Asc("C") Then      '包含A,B,C
                        arr(i) = "2"
                    ElseIf Asc(c) >= Asc("D") And Asc(c) <= Asc("F") Then  '包含D,E,F
                        arr(i) = "3"
                    ElseIf Asc(c) >= Asc("G") And Asc(c) <= Asc("I") Then '包含G,H,I
                        arr(i) = "4"
                    ElseIf Asc(c) >= Asc("J") And Asc(c) <= Asc("L") Then '包含J,K,L
                        arr(i) = "5"
                    ElseIf Asc(c) >= Asc("M") And Asc(c) <= Asc("O") Then '包含M,N,O
                        arr(i) = "6"
                    ElseIf Asc(c) >= Asc("P") And Asc(c) <= Asc("S") Then '包含P,Q,R,S
                        arr(i) = "7"
                    ElseIf Asc(c) >= Asc("T") And Asc(c) <= Asc("V") Then '包含T,U,V
                        arr(i) = "8"
                    ElseIf Asc(c) >= Asc("W") And Asc(c) <= Asc("Y") Then '包含W,X,Y
                        arr(i) = "9"
                    ElseIf Asc(c) >= Asc("Z") And Asc(c) <= Asc("]") Then '包含Z和符号
                        '占位
                    End If
                End If
                i += 1
            Next
            Return arr
        End Function
        ''' <summary>
        ''' 收信箱
        ''' </summary>
        Public Property Inbox As Collection(Of SMS) = New Collection(Of SMS)

        Private Property PEER_NUMBER As String = ""

    End Class
End Namespace
