' Shared helper that reads the game's TIMERA native value.
Option Strict On
Imports System.Windows.Forms
Imports GTA


Public Class Common

#Region "References"
    Public Shared Function getTimerA() As Integer
        ' Call(Of Integer) returns the native's result as an Integer.
        Return GTA.Native.[Function].Call(Of Integer)("TIMERA")
    End Function
#End Region
End Class
