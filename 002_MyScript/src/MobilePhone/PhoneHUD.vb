Imports GTA

Namespace MobilePhone
''' <summary>
''' Keeps the menus and display settings. PHONE_MENU is the main menu, DISPLAYING_MENU is the one on
''' screen, and DISPLAYING_MENU_P is the one to return to.
''' </summary>
Public Class PhoneHUD
    'external variables
    Private Property HUD_BACKGROUND As New MobileHUDColor(0, 0, 0, 255)
    Private Property HUD_FOREGROUND As New MobileHUDColor(255, 255, 255, 255)
    Private Property HUD_SELECTED_FOREGROUND As New MobileHUDColor(255, 255, 255, 255)
    Private Property HUD_SELECTED_BACKGROUND_COLOR As New MobileHUDColor(0, 0, 0, 255)
    Private Property HUD_TEXT_BACKGROUND As Boolean = True
    Private Property HUD_TEXT_SIZE_NORMAL As Double = 0.5
    Private Property HUD_TEXT_SIZE_ZOOM As Single = 1.7
    Private Property HUD_MENU_ITEM_HEIGHT As Single = 0.2
    Private Property HUD_MENU_OFFSET_TOP As Single = 0.05
    Private Property HUD_PHOTO_ALPHA As Integer = 0
    Private Property HUD_FONT As Integer = 3

    ''' <summary>
    ''' These start as empty collections. Only setPreviousDisplayMenu can make one Nothing, which is
    ''' why the getters check.
    ''' </summary>
    Private Property PHONE_MENU As New Collections.ObjectModel.Collection(Of MenuItem)
    Private Property DISPLAYING_MENU As New Collections.ObjectModel.Collection(Of MenuItem)
    Private Property DISPLAYING_MENU_P As New Collections.ObjectModel.Collection(Of MenuItem)

    ''' <summary>
    ''' Returns the new item's index, which is the count before adding. For example, a menu with 3
    ''' items returns 3. The new item starts with an empty submenu.
    ''' </summary>
    Public Function addMenuItem(ByVal Menu As Collections.ObjectModel.Collection(Of MenuItem), ByVal Name As String, Optional Message As String = "") As Integer
        ' This function attempts to add a menu item to the menu exclusively based on it's name. It can be used for applications on all screens
        ' Important note; the values are returned based on their count before being added to the Menu
        Dim Index As Integer = Menu.Count
        Dim newMenuItem As New MenuItem(Name, False, New Collections.ObjectModel.Collection(Of MenuItem), Message)
        Menu.Add(newMenuItem)
        Return Index
    End Function
    ''' <summary>
    ''' Returns the new item's index in Menu.SubMenu, or -1 when Menu is Nothing. The item is
    ''' appended to the end of Menu.SubMenu.
    ''' </summary>
    Public Function addSubMenuItem(ByVal Menu As MenuItem, ByVal Name As String, Optional Message As String = "") As Integer
        ' This function attempts to add a submenu based on it's name. It can be used for applications
        ' It returns -1 if it fails to add the submenu due to it not selecting a valid MenuItem from the Displaying Menu
        If Menu Is Nothing Then Return -1
        Dim newMenuItem As New MenuItem(Name, False, New Collections.ObjectModel.Collection(Of MenuItem), Message)
        Dim Index As Integer = Menu.SubMenu.Count
       Menu.SubMenu.Add(newMenuItem)
        Return Index
    End Function
    ''' <summary>
    ''' Copies item references into the existing DISPLAYING_MENU instead of replacing it, so
    ''' collections returned earlier by getDisplayMenu see the change. Passing DISPLAYING_MENU
    ''' itself empties it, because Clear runs before the copy.
    ''' </summary>
    Public Sub setDisplayMenu(ByVal MenuCol As Collections.ObjectModel.Collection(Of MenuItem))
        ' This sub allows you to set the display menu to any given collection
        ' Just pass the collection of menu items to it
        DISPLAYING_MENU.Clear() 'clear the current menu collection
        For Each mnu In MenuCol 'Since the menu screen will only use the main menu,
            DISPLAYING_MENU.Add(mnu)  'Since both the Phone_menu and displaying menu start off identical,
        Next  'I'll simply set the displaying_menu to the Collection specified for ease of use
    End Sub
    ''' <summary>
    ''' Passing getMainMenu() leaves both menus empty, because PHONE_MENU is cleared before it is
    ''' read.
    ''' </summary>
    Public Sub setMainMenu(ByVal MenuCol As Collections.ObjectModel.Collection(Of MenuItem))
        ' This sub allows you to set the main phone menu to any given collection
        ' Just pass the collection of menu items to it
        PHONE_MENU.Clear() 'clear the current menu collection
        For Each mnu In MenuCol 'Since the menu screen will only use the main menu,
            PHONE_MENU.Add(mnu)   'Since both the Phone_menu and displaying menu start off identical,
        Next   'I'll simply set the displaying_menu to the Collection specified for ease of use
        ' The two menus become separate collections sharing the same MenuItem objects, so submenus
        ' added through one appear in the other.
        Me.setDisplayMenu(MenuCol)
    End Sub
    ''' <summary>
    ''' DISPLAYING_MENU_P is not cleared here.
    ''' </summary>
    Public Sub ClearAllMenus()
        Me.PHONE_MENU.Clear()
        Me.DISPLAYING_MENU.Clear()
    End Sub

    'Getters / Setters for properties
    Public Function getMainMenu() As Collections.ObjectModel.Collection(Of MenuItem)
        ' The fallback collection is new on each call and is not stored, so items added to it are
        ' lost.
        If Me.PHONE_MENU Is Nothing Then
            Return New Collections.ObjectModel.Collection(Of MenuItem) 'create a new empty collection since the menu is not defined
        Else
            Return Me.PHONE_MENU 'return the Phone_Menu collection
        End If
    End Function
    Public Function getDisplayMenu() As Collections.ObjectModel.Collection(Of MenuItem)
        If Me.DISPLAYING_MENU Is Nothing Then
            Return New Collections.ObjectModel.Collection(Of MenuItem) 'create a new empty collection since the displaying_menu is not defined
        Else
            Return Me.DISPLAYING_MENU 'return the displaying_menu collection
        End If
    End Function
    Public Function getPreviousDisplayMenu() As Collections.ObjectModel.Collection(Of MenuItem)
        If Me.DISPLAYING_MENU_P Is Nothing Then
            Return New Collections.ObjectModel.Collection(Of MenuItem) 'create a new empty collection since the Displaying_Menu_p is not defined
        Else
            Return Me.DISPLAYING_MENU_P 'return the Displaying_Menu_p collection
        End If
    End Function
    ''' <summary>
    ''' Stores the reference, not a copy. If this is given getDisplayMenu(), the next setDisplayMenu
    ''' call clears the previous menu too.
    ''' </summary>
    Public Sub setPreviousDisplayMenu(ByVal NewMenu As Collections.ObjectModel.Collection(Of MenuItem))
        ' This sub specifies the menu that was previously on view for apps with several screens,
        ' With this sub, you can revert to the menu that was on view before any calls
        Me.DISPLAYING_MENU_P = NewMenu 'Just assign the new menu to the prevdisplaying menu
    End Sub
    ''' <summary>
    ''' The font is loaded before it is recorded, so HUD_FONT always names a font that was requested
    ''' from the game.
    ''' </summary>
    Public Sub setFont(ByVal FontId As Int32)
        ' This sub changes the font of the hud to the one you specify
        Native.Function.Call("LOAD_TEXT_FONT", FontId) 'load the specified font
        Me.HUD_FONT = FontId 'update the font on the object
    End Sub
    Public Sub setMenuOffsetTop(ByVal Top As Single)
        ' This sub changes the first menu item top offset
        Me.HUD_MENU_OFFSET_TOP = Top 'update the top of the menu items area on the object
    End Sub
    Public Function getMenuOffsetTop() As Single
        ' This function gets the first menu item top offset
        Return Me.HUD_MENU_OFFSET_TOP 'return the top of the menu items area on the object
    End Function
    Public Function getFont() As Int32
        ' This function gets the current font of the hud
        Return Me.HUD_FONT
    End Function
    Public Sub setMenuItemHeight(ByVal Height As Single)
        ' This sub changes the height of the menu items
        Me.HUD_MENU_ITEM_HEIGHT = Height
    End Sub
    Public Function getMenuItemHeight() As Single
        ' This function returns the height of the menu items
        Return Me.HUD_MENU_ITEM_HEIGHT
    End Function
    Public Sub setFontSize(ByVal TextSize As Double)
        ' This sub sets the size of the font for the menu items
        Me.HUD_TEXT_SIZE_NORMAL = TextSize
    End Sub
    Public Function getFontSize() As Double
        ' This function returns the size of the font for the menu items
        Return Me.HUD_TEXT_SIZE_NORMAL
    End Function
    Public Sub setSelectedTextSize(ByVal Size As Single)
        ' This sub sets the sise of the text for the selected text
        Me.HUD_TEXT_SIZE_ZOOM = Size
    End Sub
    Public Function getSelectedTextSize() As Single
        ' This function returns the size of the font for the selected font
        Return Me.HUD_TEXT_SIZE_ZOOM
    End Function
    Public Sub setPhotoOpacity(ByVal A As Integer)
        ' This sub changes the opacity of the photo in the phone's background from the default to the specified one
        Me.HUD_PHOTO_ALPHA = A
    End Sub
    Public Function getPhotoOpacity() As Integer
        ' This function returns the alpha channel of the photo in the background
        Return Me.HUD_PHOTO_ALPHA
    End Function
    ''' <summary>
    ''' Each colour setter builds a new MobileHUDColor in R, G, B, A order. The defaults use 0 to
    ''' 255, and no range check is made here.
    ''' </summary>
    Public Sub setBackgroundColor(ByVal R As Integer, G As Integer, B As Integer, A As Integer)
        ' This sub changes the background of the virtual phone and all the font backgrounds on all screens
        Me.HUD_BACKGROUND = New MobileHUDColor(R, G, B, A)
    End Sub
    Public Function getBackgroundColor() As MobileHUDColor
        ' This function returns the background color of the phone and all the text
        Return Me.HUD_BACKGROUND
    End Function
    Public Sub setForegroundColor(ByVal R As Integer, G As Integer, B As Integer, A As Integer)
        ' This sub changes the Foreground color of the virtual phone and all the non-selected text
        Me.HUD_FOREGROUND = New MobileHUDColor(R, G, B, A)
    End Sub
    Public Function getForegroundColor() As MobileHUDColor
        ' This function returns the Foreground color of the phone and all the non-selected text
        Return Me.HUD_FOREGROUND
    End Function
    Public Sub setSelectedTextColor(ByVal R As Integer, G As Integer, B As Integer, A As Integer)
        ' This sub changes the foreground of the selected menu item to the one specified
        Me.HUD_SELECTED_FOREGROUND = New MobileHUDColor(R, G, B, A)
    End Sub
    Public Function getSelectedTextColor() As MobileHUDColor
        ' This function returns the foreground color of the selected menu item
        Return Me.HUD_SELECTED_FOREGROUND
    End Function
    Public Sub setSelectedTextBackground(ByVal R As Integer, G As Integer, B As Integer, A As Integer)
        ' This sub changes the background of the selected menu item to the one specified
        Me.HUD_SELECTED_BACKGROUND_COLOR = New MobileHUDColor(R, G, B, A)
    End Sub
    Public Function getSelectedTextBackground() As MobileHUDColor
        ' This function returns the background color of the selected menu item
        Return Me.HUD_SELECTED_BACKGROUND_COLOR
    End Function
    Public Sub setTextHasBackground(ByVal Enabled As Boolean)
        ' This sub allows you to toggle whether the text has a background or not
        Me.HUD_TEXT_BACKGROUND = Enabled
    End Sub
    Public Function getTextHasBackground() As Boolean
        ' This function returns a boolean value indicating if the HUD text has a background
        Return Me.HUD_TEXT_BACKGROUND
    End Function
    ''' <summary>
    ''' All defaults come from the property initializers above.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
End Namespace
