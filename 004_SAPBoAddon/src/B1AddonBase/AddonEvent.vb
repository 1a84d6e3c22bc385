' Carries one add-on event as a mutable set of values: the form, item, column and row it concerns,
' the menu and object UIDs, the parent form, before/after and success flags, a message, a
' parameter object and a base event type. Each constructor fills only the fields that fit one kind
' of event (form, menu or base event), and the rest keep their defaults. EventSign labels the
' event. It starts as "UserEvent" and is replaced by the enum member's name when a base event type
' arrives through the enum-only constructor or the BaseEventType setter, as long as no other sign
' was set first.
Namespace B1AddonBase
	Public Class AddonEvent


		Private _BeforeEvent As Boolean = False
		Private _ActionSuccess As Boolean = False

		Private _BubbleEvent As Boolean = True
		Private _FormType As String
		Private _FormUID As String
		Private _ItemUID As String
		Private _Row As Integer
		Private _ColUID As String
		Private _MenuUID As String
		Private _ObjectUID As String

		Private _FatherFormType As String
		Private _FatherFormUID As String

		''' <summary>
		''' "UserEvent" marks that no explicit sign was given. The enum-only constructor and the
		''' BaseEventType setter compare against it and overwrite the sign only while it still holds
		''' this value.
		''' </summary>
		Private _EventSign As String = "UserEvent"
		Private _BaseEventType As EnumBaseEventType
        Private _Msg As String
        Private _parameter As AddonEventParameter
		Public Sub New()

		End Sub
		''' <summary>
		''' Form-event constructor: the menu UID, item, column and base event type stay at their
		''' defaults (Nothing or the enum's zero value), and ItemRow stays 0.
		''' </summary>
		Public Sub New(ByVal sEventSign As String, ByVal sFormType As String, ByVal sFormUID As String, ByVal sObjectUID As String)
			_EventSign = sEventSign
			_FormType = sFormType : _FormUID = sFormUID : _ObjectUID = sObjectUID
		End Sub
		Public Sub New(ByVal sEventSign As String, ByVal sMenuUID As String, ByVal sObjectUID As String)
			_EventSign = sEventSign : _MenuUID = sMenuUID : _ObjectUID = sObjectUID
		End Sub

		''' <summary>
		''' The explicit sign wins here because the field is assigned directly, bypassing the
		''' BaseEventType setter's renaming.
		''' </summary>
		Public Sub New(ByVal sEventSign As String, ByVal btBaseEvent As EnumBaseEventType)
			_EventSign = sEventSign : _BaseEventType = btBaseEvent
		End Sub
        ''' <summary>
        ''' On a new instance _EventSign still equals the "UserEvent" initializer, so the sign
        ''' becomes the enum member's name; a member named X gives EventSign "X".
        ''' </summary>
        Public Sub New(ByVal btBaseEvent As EnumBaseEventType)
            If _EventSign = "UserEvent" Then
                _EventSign = btBaseEvent.ToString
            End If
            _BaseEventType = btBaseEvent
        End Sub

		Public Property Parameter() As AddonEventParameter
			Get
				Return _parameter
			End Get
			Set(ByVal value As AddonEventParameter)
				_parameter = value
			End Set
		End Property

		Public Property Message() As String
			Get
				Return _Msg
			End Get
			Set(ByVal value As String)
				_Msg = value
			End Set
		End Property

		Public Property BeforeEvent() As Boolean
			Get
				Return _BeforeEvent
			End Get
			Set(ByVal value As Boolean)
				_BeforeEvent = value
			End Set
		End Property
		''' <summary>
		''' Spelled ActionSucess as it stands; it starts False like BeforeEvent.
		''' </summary>
		Public Property ActionSucess() As Boolean
			Get
				Return _ActionSuccess
			End Get
			Set(ByVal value As Boolean)
				_ActionSuccess = value
			End Set
		End Property

		Public Property FormType() As String
			Get
				Return _FormType
			End Get
			Set(ByVal value As String)
				_FormType = value
			End Set
		End Property
		Public Property FormUID() As String
			Get
				Return _FormUID
			End Get
			Set(ByVal value As String)
				_FormUID = value
			End Set
		End Property
		Public Property ItemUID() As String
			Get
				Return _ItemUID
			End Get
			Set(ByVal value As String)
				_ItemUID = value
			End Set
		End Property
		Public Property ItemCol() As String
			Get
				Return _ColUID
			End Get
			Set(ByVal value As String)
				_ColUID = value
			End Set
		End Property
		Public Property ItemRow() As Integer
			Get
				Return _Row
			End Get
			Set(ByVal value As Integer)
				_Row = value
			End Set
		End Property
		Public Property MenuUID() As String
			Get
				Return _MenuUID
			End Get
			Set(ByVal value As String)
				_MenuUID = value
			End Set
		End Property
		Public Property ObjectUID() As String
			Get
				Return _ObjectUID
			End Get
			Set(ByVal value As String)
				_ObjectUID = value
			End Set
		End Property
		Public Property EventSign() As String
			Get
				Return _EventSign
			End Get
			Set(ByVal value As String)
				_EventSign = value
			End Set
		End Property
		Public Property BaseEventType() As EnumBaseEventType
			Get
				Return _BaseEventType
			End Get
			Set(ByVal value As EnumBaseEventType)
				_BaseEventType = value
				' The rename happens only once. After setting type A the sign is "A", so a later
				' set to type B changes BaseEventType but leaves EventSign "A". Likewise, a sign
				' assigned through EventSign before this point is kept.
				If _EventSign = "UserEvent" Then
					_EventSign = value.ToString
				End If
			End Set
		End Property

		Public Property FatherFormType() As String
			Get
				Return _FatherFormType
			End Get
			Set(ByVal Value As String)
				_FatherFormType = Value
			End Set
		End Property

		Public Property FatherFormUID() As String
			Get
				Return _FatherFormUID
			End Get
			Set(ByVal value As String)
				_FatherFormUID = value
			End Set
		End Property
	End Class
End Namespace
