Namespace B1ToDatabase
Public Class B1Menu_SetPassword : Inherits B1Menu

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub AddMenuItems()
        ' Adds a string menu entry under parent menu "43525", passing the position -1 as given.
        Me.Menus.AddMenu("PELVIVIO_DbSetPassword", "账套密码设置", SAPbouiCOM.BoMenuType.mt_STRING, "43525", -1, "")
    End Sub

    ''' <summary>
    ''' Acts only after the menu action and opens the form type that B1Form_SetPassword sets as its
    ''' FormType.
    ''' </summary>
    Private Sub B1Menu_SetPassword_myMenuEvent(ByVal pVal As B1AddonBase.B1MenuEvent, ByRef BubbleEvent As Boolean) Handles Me.myMenuEvent

        If pVal.BeforeAction Then
            Exit Sub
        End If

        ''账套
        If pVal.MenuUID = "PELVIVIO_DbSetPassword" Then

            ShowForm("PELVIVIO_SetPassword")

        End If

    End Sub
End Class
End Namespace
