' Holds arrays of item UIDs to enable or disable in each form mode: new, find, always and browse.
' Browse mode is further split by a status value, with one BrowseModeSetting per status gathered
' in BrowseModeSettings. Every array stays Nothing until assigned, so code that reads them must
' allow for Nothing.
#Region "表單作業狀態設定"
Public Class FormModeSetting
    Private _StatusItemUID As String
    Private _AlwaysEnable() As String
    Private _AlwaysDisable() As String

    Private _FindEnable() As String
    Private _FindDisable() As String

    Private _NewEnable() As String
    Private _NewDisable() As String

    Private _BrowseModeSettingList As BrowseModeSettings = New BrowseModeSettings()

    Public ReadOnly Property BrowseModeSettingList As BrowseModeSettings
        Get
            Return _BrowseModeSettingList
        End Get
    End Property

    Public Property itmNewModeDisable() As String()
        Get
            Return _NewDisable
        End Get
        Set(value() As String)
            _NewDisable = value
        End Set
    End Property

    Public Property itmNewModeEnable() As String()
        Get
            Return _NewEnable
        End Get
        Set(value() As String)
            _NewEnable = value
        End Set
    End Property

    Public Property itmFindModeEnable() As String()
        Get
            Return _FindEnable
        End Get
        Set(value() As String)
            _FindEnable = value
        End Set
    End Property


    Public Property itmFindModeDisable() As String()
        Get
            Return _FindDisable
        End Get
        Set(value() As String)
            _FindDisable = value
        End Set
    End Property


    Public Property itmAlwaysEnable() As String()
        Get
            Return _AlwaysEnable
        End Get
        Set(value() As String)
            _AlwaysEnable = value
        End Set
    End Property

    Public Property itmAlwaysDisable() As String()
        Get
            Return _AlwaysDisable
        End Get
        Set(value() As String)
            _AlwaysDisable = value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Object for callers but stored as a String, so an assigned value is converted to
    ''' String when set and is read back as that String.
    ''' </summary>
    Public Property StatusItemUID() As Object
        Get
            Return _StatusItemUID
        End Get
        Set(value As Object)
            _StatusItemUID = value
        End Set
    End Property
End Class

Public Class BrowseModeSetting
    Private _Status As String
    Private _BrowseDisable() As String
    Private _BrowseEnable() As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Uses the same Object-over-String storage as StatusItemUID; Contains compares this value with
    ''' the status string it is given.
    ''' </summary>
    Public Property Status() As Object
        Get
            Return _Status
        End Get
        Set(value As Object)
            _Status = value
        End Set
    End Property

    Public Property itmBrowseModeDisable() As String()
        Get
            Return _BrowseDisable
        End Get
        Set(value() As String)
            _BrowseDisable = value
        End Set
    End Property

    Public Property itmBrowseModeEnable() As String()
        Get
            Return _BrowseEnable
        End Get
        Set(value() As String)
            _BrowseEnable = value
        End Set
    End Property

End Class

''' <summary>
''' Extends List, so the usual List members stay available alongside the parameterless Add below.
''' </summary>
Public Class BrowseModeSettings
    Inherits List(Of BrowseModeSetting)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Appends an empty setting and returns it, so the caller fills in Status and the item arrays
    ''' after adding.
    ''' </summary>
    Public Function Add() As BrowseModeSetting
        Dim setting As New BrowseModeSetting
        MyBase.Add(setting)
        Return setting
    End Function

    ''' <summary>
    ''' Returns the matching setting itself rather than a Boolean. Add does not block repeated
    ''' statuses, so the first match in insertion order wins, and Nothing means no entry has that
    ''' status.
    ''' </summary>
    Public Function Contains(ByVal Status As String) As BrowseModeSetting
        For Each setting In Me
            If setting.Status = Status Then
                Return setting
            End If
        Next

        Return Nothing
    End Function

End Class
#End Region
