' Stand-in for the ScriptHookDotNet API (namespace GTA): not the real hook and not the game.
' It holds only the members that the three parts call; the game state behind them is in Host.vb.
Imports System.Windows.Forms
Imports GTA.StandIn

''' <summary>A script the host creates; every instance gets Tick and KeyDown from the host.</summary>
Public Class Script
    Public Event Tick(ByVal sender As System.Object, ByVal e As EventArgs)
    Public Event KeyDown(ByVal sender As System.Object, ByVal e As KeyEventArgs)

    Public Sub New()
        Host.Scripts.Add(Me)
    End Sub

    Friend Sub RaiseTick()
        RaiseEvent Tick(Me, EventArgs.Empty)
    End Sub

    Friend Sub RaiseKeyDown(ByVal Key As Keys)
        RaiseEvent KeyDown(Me, New KeyEventArgs(Key))
    End Sub
End Class

Public Class KeyEventArgs
    Inherits EventArgs
    Public ReadOnly Property Key As Keys

    Public Sub New(ByVal Key As Keys)
        Me.Key = Key
    End Sub
End Class

Public Structure Vector2
    Public X As Single
    Public Y As Single

    Public Sub New(ByVal X As Single, ByVal Y As Single)
        Me.X = X
        Me.Y = Y
    End Sub

    Public Shared Operator *(ByVal V As Vector2, ByVal Scale As Single) As Vector2
        Return New Vector2(V.X * Scale, V.Y * Scale)
    End Operator
End Structure

Public Structure Vector3
    Public X As Single
    Public Y As Single
    Public Z As Single

    Public Sub New(ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
        Me.X = X
        Me.Y = Y
        Me.Z = Z
    End Sub
End Structure

Public Class Model
    Public ReadOnly Property Hash As Integer

    Public Sub New(ByVal Hash As Integer)
        Me.Hash = Hash
    End Sub

    Public Overrides Function ToString() As String
        Return "Model " & Hash
    End Function
End Class

Public Class Camera
    Public Property Position As Vector3
    Public Property FOV As Single
End Class

Public Class Ped
    Public Property Position As Vector3

    ''' <summary>The offset is added as it is: the stand-in ped never turns.</summary>
    Public Function GetOffsetPosition(ByVal Offset As Vector3) As Vector3
        Return New Vector3(Position.X + Offset.X, Position.Y + Offset.Y, Position.Z + Offset.Z)
    End Function

    Public Shared Operator =(ByVal A As Ped, ByVal B As Ped) As Boolean
        Return A Is B
    End Operator

    Public Shared Operator <>(ByVal A As Ped, ByVal B As Ped) As Boolean
        Return A IsNot B
    End Operator

    Public Overrides Function ToString() As String
        Return "Ped"
    End Function
End Class

Public Class Player
    Public ReadOnly Property Character As New Ped
    Public ReadOnly Property Index As Integer = 0
End Class

Public Class [Object]
    Public Property Position As Vector3
    Public Property Deleted As Boolean

    ''' <summary>
    ''' An empty body: the hook hands the object back to the game to clean up when it likes, while
    ''' here nothing changes.
    ''' </summary>
    Public Sub NoLongerNeeded()
    End Sub

    Public Sub Delete()
        Deleted = True
    End Sub

    Public Overrides Function ToString() As String
        Return "Object"
    End Function
End Class

Public Class Game
    ''' <summary>The setting GTA_INSTALL_FOLDER, else the stand-in game folder beside the program.</summary>
    Public Shared Property InstallFolder As String = IO.Path.GetFullPath(If(Environment.GetEnvironmentVariable("GTA_INSTALL_FOLDER"),
        IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "game")))
    Public Shared Property LocalPlayer As New Player
    Public Shared Property DefaultCamera As New Camera
    ''' <summary>
    ''' Set once to DefaultCamera, so it never follows a scripted camera as the hook's current
    ''' camera does.
    ''' </summary>
    Public Shared ReadOnly Property CurrentCamera As Camera = DefaultCamera

    ''' <summary>
    ''' Only recorded in Host.Texts, unlike the hook, which draws the text on screen.
    ''' </summary>
    Public Shared Sub DisplayText(ByVal Text As String)
        Host.Texts.Add(Text)
    End Sub

    Public Shared Function Exists(ByVal Thing As [Object]) As Boolean
        Return Thing IsNot Nothing AndAlso Not Thing.Deleted
    End Function
End Class

Namespace Native
    Public Class Pointer
        Public Property Value As System.Object

        Public Sub New(ByVal ValueType As Type)
            If ValueType.IsValueType Then Value = Activator.CreateInstance(ValueType)
        End Sub

        Public Sub SetValue(ByVal NewValue As System.Object)
            Value = NewValue
        End Sub

        Public Overrides Function ToString() As String
            Return "&" & Host.Format(Value)
        End Function
    End Class

    ''' <summary>Every call goes to the stand-in game, which records it and answers from its state.</summary>
    Public Class [Function]
        Public Shared Sub [Call](ByVal Name As String, ByVal ParamArray Arguments() As System.Object)
            Host.Native(Name, Arguments)
        End Sub

        Public Shared Function [Call](Of T)(ByVal Name As String, ByVal ParamArray Arguments() As System.Object) As T
            Dim Answer As System.Object = Host.Native(Name, Arguments)
            If Answer Is Nothing Then Return Nothing
            If TypeOf Answer Is T Then Return DirectCast(Answer, T)
            Return DirectCast(Convert.ChangeType(Answer, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
        End Function
    End Class
End Namespace
