' Stand-in for the game and the host that loads scripts: not GTA IV and not ScriptHookDotNet.
' It keeps the game state plainly, records every native call and answers from that state;
' Runner plays the host on the command line (see README).
Imports System.Globalization
Imports System.Windows.Forms

Namespace StandIn
    Public Class NativeCall
        Public ReadOnly Property Name As String
        Public ReadOnly Property Arguments As System.Object()

        Public Sub New(ByVal Name As String, ByVal Arguments As System.Object())
            Me.Name = Name
            Me.Arguments = Arguments
        End Sub

        Public Overrides Function ToString() As String
            Return Name & "(" & String.Join(", ", Arguments.Select(AddressOf Host.Format)) & ")"
        End Function
    End Class

    Public Class Host
        Public Const TickLength As Integer = 50
        Public Const SoundLength As Integer = 300

        Public Shared ReadOnly Property Scripts As New List(Of Script)
        Public Shared ReadOnly Property Calls As New List(Of NativeCall)
        Public Shared ReadOnly Property Texts As New List(Of String)
        ''' <summary>Answers by native name that override the game state.</summary>
        Public Shared ReadOnly Property Answers As New Dictionary(Of String, System.Object)
        Public Shared Property Time As Integer

        ' Input for the next tick.
        Public Shared Property Wheel As Integer
        Public Shared ReadOnly Property Clicks As New List(Of Integer)
        Public Shared ReadOnly Property AsciiKeys As New List(Of Integer)
        Public Shared Property Mouse As Vector2

        Private Shared NextHandle As Integer
        Private Shared ReadOnly SoundStarts As New Dictionary(Of Integer, Integer)
        Private Shared ReadOnly StoppedSounds As New HashSet(Of Integer)
        Private Shared ReadOnly Requested As New HashSet(Of String)
        Private Shared ReadOnly Dictionaries As New HashSet(Of Integer)
        Private Shared PhoneObject As [Object]

        Public Shared Sub Reset()
            Scripts.Clear() : Calls.Clear() : Texts.Clear() : Answers.Clear()
            SoundStarts.Clear() : StoppedSounds.Clear() : Requested.Clear() : Dictionaries.Clear()
            Time = 0 : NextHandle = 0 : PhoneObject = Nothing
            ClearInput()
            Game.CurrentCamera.FOV = 0
        End Sub

        Private Shared Sub ClearInput()
            Wheel = 0 : Clicks.Clear() : AsciiKeys.Clear() : Mouse = New Vector2
        End Sub

        ''' <summary>One game frame: time moves on, every script ticks, then the input is used up.</summary>
        Public Shared Sub Tick()
            ' Every frame is exactly 50 ms here, while the game's frame time varies.
            Time += TickLength
            Try
                For Each S As Script In Scripts.ToArray()
                    S.RaiseTick()
                Next
            Finally
                ClearInput()
            End Try
        End Sub

        Public Shared Sub KeyDown(ByVal Key As Keys)
            For Each S As Script In Scripts.ToArray()
                S.RaiseKeyDown(Key)
            Next
        End Sub

        Public Shared Function CallsOf(ByVal Name As String) As List(Of NativeCall)
            Return Calls.Where(Function(C) C.Name = Name).ToList()
        End Function

        Friend Shared Function Native(ByVal Name As String, ByVal Arguments As System.Object()) As System.Object
            Calls.Add(New NativeCall(Name, Arguments))
            If Answers.ContainsKey(Name) Then Return Answers(Name)
            Select Case Name
                Case "TIMERA"
                    Return Time
                Case "GET_SOUND_ID"
                    NextHandle += 1
                    Return NextHandle
                Case "PLAY_SOUND_FROM_PED"
                    SoundStarts(CInt(Arguments(0))) = Time
                Case "STOP_SOUND"
                    StoppedSounds.Add(CInt(Arguments(0)))
                Case "HAS_SOUND_FINISHED"
                    Dim Id As Integer = CInt(Arguments(0))
                    ' A sound counts as finished once stopped, if it was never played, or 300 ms
                    ' after it started, whatever its real length.
                    Return StoppedSounds.Contains(Id) OrElse Not SoundStarts.ContainsKey(Id) OrElse Time - SoundStarts(Id) >= SoundLength
                Case "GET_MOUSE_WHEEL"
                    Arguments(0).Value = Wheel
                Case "IS_MOUSE_BUTTON_JUST_PRESSED"
                    Return Clicks.Contains(CInt(Arguments(0)))
                Case "GET_ASCII_JUST_PRESSED"
                    Dim Pressed As Integer = If(AsciiKeys.Contains(CInt(Arguments(0))), 1, 0)
                    Arguments(1).Value = Pressed
                    Return Pressed
                Case "GET_MOUSE_INPUT"
                    Arguments(0).Value = CInt(Mouse.X)
                    Arguments(1).Value = CInt(Mouse.Y)
                Case "ASCII_INT_TO_STRING"
                    Return ChrW(CInt(Arguments(0))).ToString()
                Case "CREATE_MOBILE_PHONE"
                    PhoneObject = New [Object]
                Case "DESTROY_MOBILE_PHONE"
                    PhoneObject = Nothing
                Case "GET_MOBILE_PHONE_RENDER_ID"
                    Arguments(0).Value = If(PhoneObject Is Nothing, 0, 1)
                Case "GET_OBJECT_PED_IS_HOLDING"
                    Return PhoneObject
                Case "REQUEST_SCRIPT", "REQUEST_STREAMED_TXD"
                    Requested.Add(CStr(Arguments(0)))
                Case "HAS_SCRIPT_LOADED", "HAS_STREAMED_TXD_LOADED"
                    ' Anything requested counts as loaded at once, while the game streams scripts
                    ' and texture dictionaries in over later frames.
                    Return Requested.Contains(CStr(Arguments(0)))
                Case "LOAD_TXD"
                    For Each Folder As String In {"", "TBOGT", "TLAD"}
                        ' Only the file's presence under the install folder decides; its contents
                        ' are never read.
                        If IO.File.Exists(IO.Path.Combine(Game.InstallFolder, Folder, "pc", "textures", Arguments(0) & ".wtd")) Then
                            NextHandle += 1
                            Dictionaries.Add(NextHandle)
                            Return NextHandle
                        End If
                    Next
                    Return 0
                Case "REMOVE_TXD"
                    Dictionaries.Remove(CInt(Arguments(0)))
                Case "GET_TEXTURE"
                    If Not Dictionaries.Contains(CInt(Arguments(0))) Then Return 0
                    NextHandle += 1
                    Return NextHandle
                Case "CAN_FONT_BE_LOADED", "IS_MODEL_IN_CDIMAGE"
                    ' Fonts and models are always reported available.
                    Return True
            End Select
            Return Nothing
        End Function

        Public Shared Function Format(ByVal Value As System.Object) As String
            If TypeOf Value Is String Then Return """" & CStr(Value) & """"
            If TypeOf Value Is IFormattable Then Return DirectCast(Value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return If(Value Is Nothing, "Nothing", Value.ToString())
        End Function
    End Class

    ''' <summary>
    ''' Plays the host: loads the script assemblies named on the command line, creates each public
    ''' Script class, then reads one command a line from standard input and prints what the game saw.
    ''' </summary>
    Public Module Runner
        Private Shown As Integer
        Private ShownTexts As Integer
        Private LastTick As String

        Public Sub Main(ByVal Files() As String)
            For Each File As String In Files
                Load(File)
            Next
            Dim Line As String = Console.ReadLine()
            Do Until Line Is Nothing
                Dim Words() As String = Line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If Words.Length > 0 AndAlso Not Words(0).StartsWith("#") Then Command(Words)
                Line = Console.ReadLine()
            Loop
        End Sub

        ''' <summary>Creates each public Script class of the assembly, as the hook does.</summary>
        Public Sub Load(ByVal File As String)
            For Each T As Type In Reflection.Assembly.LoadFrom(File).GetExportedTypes()
                If T.IsSubclassOf(GetType(Script)) AndAlso Not T.IsAbstract Then Run("load " & T.Name, Sub() Activator.CreateInstance(T))
            Next
        End Sub

        Private Sub Command(ByVal Words() As String)
            Dim Value As String = If(Words.Length > 1, Words(1), "")
            Select Case Words(0)
                Case "key"
                    Run(String.Join(" ", Words), Sub() Host.KeyDown(CType([Enum].Parse(GetType(Keys), Value, True), Keys)))
                Case "wheel"
                    Host.Wheel = CInt(Value)
                Case "click"
                    Host.Clicks.Add(CInt(Value))
                Case "ascii"
                    Host.AsciiKeys.Add(CInt(Value))
                Case "tick"
                    For I As Integer = 1 To If(Value = "", 1, CInt(Value))
                        Run("tick " & Host.Time \ Host.TickLength + 1, AddressOf Host.Tick, True)
                    Next
                Case "set"
                    Dim Number As Integer
                    Dim Answer As System.Object = Words(2)
                    If Integer.TryParse(Words(2), Number) Then Answer = Number Else If Boolean.TryParse(Words(2), Nothing) Then Answer = Boolean.Parse(Words(2))
                    Host.Answers(Words(1)) = Answer
                Case Else
                    Console.WriteLine("unknown command: " & String.Join(" ", Words))
            End Select
        End Sub

        ''' <summary>Runs one step and prints the native calls and texts it made under a header.</summary>
        Private Sub Run(ByVal Header As String, ByVal StepToRun As Action, Optional ByVal IsTick As Boolean = False)
            Dim Lines As New Text.StringBuilder
            Try
                StepToRun()
            Catch ex As Exception
                Lines.AppendLine("  error: " & If(ex.InnerException, ex).ToString())
            End Try
            For Each C As NativeCall In Host.Calls.Skip(Shown)
                Lines.AppendLine("  " & C.ToString())
            Next
            For Each Text As String In Host.Texts.Skip(ShownTexts)
                Lines.AppendLine("  text: " & Text)
            Next
            Shown = Host.Calls.Count
            ShownTexts = Host.Texts.Count
            Console.WriteLine("== " & Header)
            If Not (IsTick AndAlso Lines.ToString() = LastTick) Then Console.Write(Lines)
            If IsTick Then LastTick = Lines.ToString()
        End Sub
    End Module
End Namespace
