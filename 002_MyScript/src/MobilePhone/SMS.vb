Namespace MobilePhone
''' <summary>
''' Holds one text message. Every field starts as an empty string, so a field is Nothing only if the
''' constructor is given Nothing.
''' </summary>
Public Class SMS
    Public Property Sender As String = ""
    Public Property Message As String = ""
    Public Property Attachment As String = ""
    ''' <summary>
    ''' Creates a new SMS instance.
    ''' </summary>
    ''' <param name="mSender">The name of the sender</param>
    ''' <param name="mMesagge">The message of the sms</param>
    ''' <param name="mAttachment">The name of the wavefront file to be attached.</param>
    ''' <remarks>If an attachmnent is included, it will not render on the phone since I haven't perfected the model loading system</remarks>
    Public Sub New(mSender As String, mMesagge As String, Optional mAttachment As String = "")
        Me.Sender = mSender
        Me.Message = mMesagge
        Me.Attachment = mAttachment
    End Sub

End Class
End Namespace
