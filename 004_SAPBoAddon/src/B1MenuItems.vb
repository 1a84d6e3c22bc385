' Keeps an ordered collection of menu definitions keyed by MenuUID and creates them in the
' Business One client. AddMenu writes its arguments into this object's own inherited properties,
' and Add then copies those properties into a new B1MenuItem stored in the collection. So this
' object acts as a staging area that always holds the values of the last menu added. AddMenuToB1
' creates every stored menu as it is. AddMenuToB1byAuth first swaps in captions from a
' language-specific XML file, then raises a before event and an after event around each creation
' so handlers can skip individual menus. It also writes timing lines to the console.
Imports SAPBoAddon.B1AddonBase


Public Class B1MenuItems
    Inherits B1MenuItem

    ''' <summary>
    ''' The VB Collection is keyed by MenuUID, and adding an existing key throws ArgumentException,
    ''' so each MenuUID can be added only once. Integer access is 1-based.
    ''' </summary>
    Dim _Menus As New Collection
    ''' <summary>
    ''' These three fields are read from B1Addon.b when the instance is built, so B1Addon.b must
    ''' already hold the application, company and add-on before a B1MenuItems is created.
    ''' </summary>
    Dim SBOApp As SAPbouiCOM.Application = B1Addon.b.SBOApp
    Dim SBOCompany As SAPbobsCOM.Company = B1Addon.b.SBOCompany
    Dim SBOAddon As SAPBoAddon.B1AddonBase.AddonBase = B1Addon.b.SBOAddOn

    Public ReadOnly Property Items() As Collection
        Get
            Return _Menus
        End Get
    End Property

    ''' <summary>
    ''' The arguments overwrite this object's inherited properties rather than local values, and Add
    ''' copies them from there. Position -1 and an empty image file are passed through unchanged
    ''' when they are omitted.
    ''' </summary>
    Public Function AddMenu(ByVal MenuUID As String, ByVal MenuString As String, ByVal MenuType As SAPbouiCOM.BoMenuType, ByVal FatherUID As String, Optional ByVal Position As Integer = -1, Optional ByVal ImageFile As String = "") As B1MenuItem
        Me.FatherUID = FatherUID
        Me.MenuUID = MenuUID
        Me.MenuString = MenuString
        Me.MenuType = MenuType
        Me.Position = Position
        Me.ImangeFile = ImageFile
        Return Add()
    End Function

    Public Function Add() As B1MenuItem
        ' ii and newMenuItem point to the same object, so clearing newMenuItem afterwards leaves
        ' the stored item and the returned reference intact.
        Dim newMenuItem As New B1MenuItem(), ii As B1MenuItem = newMenuItem
        With newMenuItem
            .FatherUID = Me.FatherUID
            .MenuUID = Me.MenuUID
            .MenuString = Me.MenuString
            .MenuType = Me.MenuType
            .Position = Me.Position
            .ImangeFile = Me.ImangeFile
        End With

        _Menus.Add(ii, ii.MenuUID)
        newMenuItem = Nothing

        Return ii
    End Function

    ''' <summary>
    ''' The index is 1-based, as Collection indexes are; Remove(1) drops the first menu that was
    ''' added.
    ''' </summary>
    Public Sub Remove(ByVal i As Integer)
        _Menus.Remove(i)
    End Sub

    Public Sub Remove(ByVal Key As String)
        _Menus.Remove(Key)
    End Sub


    ''' <summary>
    ''' Creates every stored menu in collection order, with no caption lookup and no events; the
    ''' order matters where a child menu's FatherUID names a menu added earlier in the list.
    ''' </summary>
    Public Sub AddMenuToB1()
        For Each k As B1MenuItem In Items
            k.AddMenuToB1(SBOApp)
        Next
    End Sub

    ''' <summary>
    ''' Load dictionary of the whole menus.
    ''' 加载所有菜单名
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LoadDictionary() As Dictionary(Of String, String)
        Dim poDOM As New Xml.XmlDocument
        Dim oNodeList As Xml.XmlNodeList, oNode As Xml.XmlNode
        Dim oFileName As String, MenuUID As String, MenuTitle As String
        Dim oDictionary As New Dictionary(Of String, String)

        ' The path is base folder, then the language text, then "\Menus.xml". Nothing is inserted
        ' between the base and the language, so LanguagePackageForm needs its own trailing
        ' separator.
        oFileName = String.Format("{0}{1}\{2}.xml", B1Addon.b.LanguagePackageForm, SBOApp.Language, "Menus")

        ' A missing file yields an empty dictionary, and every menu then keeps the caption it was
        ' added with.
        If IO.File.Exists(oFileName) Then
            poDOM.Load(oFileName)
            oNodeList = poDOM.SelectNodes("//MenuKeyValue")
            For Each oNode In oNodeList
                MenuUID = If(oNode.Attributes("MenuUID") Is Nothing, Nothing, oNode.Attributes("MenuUID").Value)
                MenuTitle = If(oNode.Attributes("MenuTitle") Is Nothing, Nothing, oNode.Attributes("MenuTitle").Value)
                ' A node is skipped if either attribute is absent or empty. When a MenuUID
                ' repeats, the first title read is kept.
                If String.IsNullOrEmpty(MenuUID) = False AndAlso String.IsNullOrEmpty(MenuTitle) = False Then
                    If Not oDictionary.ContainsKey(MenuUID) Then
                        oDictionary.Add(MenuUID, MenuTitle)
                    End If
                End If
            Next
        End If

        Return oDictionary
    End Function

    Public Sub AddMenuToB1byAuth()
        '获取用户输入的菜单名称，如果有的话替换
        Dim continueAction As Boolean
        Dim _MenuItem As B1MenuItem

        Dim tNow As DateTime = Date.Now
        Console.WriteLine("" & " 开始计时 LoadDictionary事件 " & tNow.ToString("yyyy-MM-dd HH:mm:ss.fff") & " ***************************************************************")

        Dim oDictionary As Dictionary(Of String, String) = LoadDictionary()
        ' DateDiff with DateInterval.Second reports whole seconds, so a load shorter than a second
        ' usually logs 0.
        Dim tAllTime As Int32 = DateDiff(DateInterval.Second, tNow, Date.Now())
        Dim addonEvt As B1AddonBase.AddonEvent
        Console.WriteLine("" & " 结束计时 LoadDictionary事件 " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "  " & tAllTime.ToString() & " ***************************************************************")
        tNow = Date.Now
        Console.WriteLine("" & " 开始计时 创建菜单事件 菜单数：" & Items.Count.ToString() & "   " & tNow.ToString("yyyy-MM-dd HH:mm:ss.fff") & " ***************************************************************")

        For Each _MenuItem In Items
            ' The translated caption is written onto the stored item itself, so it stays in place
            ' after this call and is used by any later AddMenuToB1.
            If oDictionary.ContainsKey(_MenuItem.MenuUID) Then
                _MenuItem.MenuString = oDictionary.Item(_MenuItem.MenuUID)
            End If

            ' The flag is reset for each menu. A handler that sets it to False during the before
            ' event skips only this menu, and the loop moves on to the next one.
            continueAction = True
            '发布创建菜单的事件
            addonEvt = New B1AddonBase.AddonEvent(B1AddonBase.EnumBaseEventType.et_MenuAddToB1)
            addonEvt.ActionSucess = False
            addonEvt.MenuUID = _MenuItem.MenuUID
            addonEvt.BeforeEvent = True
            SBOAddon.RaiseAddonEvent(addonEvt, continueAction)
            If continueAction Then
                Dim tMenu As DateTime = Date.Now
                Console.WriteLine("" & " 开始计时 创建菜单 ：" & _MenuItem.MenuString & "   " & tMenu.ToString("yyyy-MM-dd HH:mm:ss.fff") & " ***************************************************************")
                _MenuItem.AddMenuToB1(SBOApp)
                tAllTime = DateDiff(DateInterval.Second, tMenu, Date.Now())
                Console.WriteLine("" & " 结束计时 创建菜单: " & _MenuItem.MenuString & "   " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "  " & tAllTime.ToString() & " ***************************************************************")
                ' The same event object is reused for the after event, now marked as successful
                ' and as not-before. The flag returned by this second raise is not read, because
                ' it is reset on the next pass.
                addonEvt.ActionSucess = True
                addonEvt.MenuUID = _MenuItem.MenuUID
                addonEvt.BeforeEvent = False
                SBOAddon.RaiseAddonEvent(addonEvt, continueAction)
            End If
        Next


        ' tNow was last reset before the loop, so this total spans the whole creation phase.
        tAllTime = DateDiff(DateInterval.Second, tNow, Date.Now())
        Console.WriteLine("" & " 结束计时 创建菜单事件 " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "  " & tAllTime.ToString() & " ***************************************************************")
    End Sub

    Public ReadOnly Property Exists(ByVal MenuUID As String) As Boolean
        Get
            ' Contains with a string checks the collection keys, so this tests whether a menu with
            ' that MenuUID was added.
            If Items.Contains(MenuUID) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

End Class
