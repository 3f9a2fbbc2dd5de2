' Plain data for the phone menu: an RGBA colour record, and menu items that are either text
' entries with a checked flag or image entries with a handle and a rectangle. Each item can hold a
' list of child items, so a menu forms a tree of MenuItem objects.
Imports System.Collections.ObjectModel

Namespace MobilePhone
    ''' <summary>
    ''' Components are stored exactly as passed, with no clamping or validation.
    ''' </summary>
    Public Structure MobileHUDColor
        Property Red As Integer
        Property Green As Integer
        Property Blue As Integer
        Property Alpha As Integer
        Public Sub New(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer, ByVal A As Integer)
            Red = R
            Green = G
            Blue = B
            Alpha = A
        End Sub
    End Structure

    Public Class MenuItem
        ''' <summary>
        ''' Property initializers run before this body, so when no submenu is passed the item keeps
        ''' its own empty collection and SubMenu is not Nothing. A passed collection is stored by
        ''' reference and shared with the caller.
        ''' </summary>
        Public Sub New(ByVal mName As String, ByVal mChecked As Boolean, Optional ByVal mSubMenu As Collection(Of MenuItem) = Nothing, Optional ByVal mMessage As String = "")                    '菜单项的构造函数
            Name = mName           '默认
            Message = mMessage
            Checked = mChecked     '默认改变菜单锁定状态
            If mSubMenu IsNot Nothing Then
                SubMenu = mSubMenu
            End If
        End Sub
        ''' <summary>
        ''' Image items leave Name empty and Checked False, while the text constructor leaves Image
        ''' 0 and the rectangle at its defaults.
        ''' </summary>
        Public Sub New(ByVal ImageHandle As Integer, ByVal ImageX As Single, ByVal ImageY As Single, _
                       ByVal ImageWidth As Single, ByVal ImageHeight As Single, _
                       Optional ByVal mSubMenu As Collection(Of MenuItem) = Nothing, Optional ByVal mMessage As String = "")
            Image = ImageHandle
            X = ImageX
            Y = ImageY
            Width = ImageWidth
            Height = ImageHeight
            Message = mMessage
            If mSubMenu IsNot Nothing Then
                SubMenu = mSubMenu
            End If
        End Sub
        Property Name As String = ""
        Property [Checked] As Boolean = False
        Property Message As String = ""
        Property SubMenu As Collection(Of MenuItem) = New Collection(Of MenuItem)
        Property Image As Integer = 0
        Property X As Single = 0.5
        Property Y As Single = 0.0
        Property Width As Single = 1.0
        Property Height As Single = 0.2
    End Class


End Namespace
