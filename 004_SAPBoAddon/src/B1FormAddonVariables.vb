''' <summary>
''' Keeps per-form variable sets in two levels of Hashtable: B1FormAddonVariables holds one
''' B1FormVariables per form UID for a single form type, and each B1FormVariables holds
''' B1FormVariable objects keyed by their Name. Item lookups return Nothing when a key is absent,
''' and Remove ignores keys it does not hold. Adding an object whose key is already stored replaces
''' the stored entry, so the last one added wins. Only the name-based Add refuses a duplicate, and
''' it does so by throwing.
''' </summary>
Public Class B1FormAddonVariables
    Private _UserVariables As Hashtable = New Hashtable()

    Public Sub New(FormType As String)
        _FormType = FormType
    End Sub
    Public ReadOnly Property FormType As String

    Public ReadOnly Property Count() As Integer
        Get
            Return _UserVariables.Count
        End Get
    End Property
    Public ReadOnly Property Item(ByVal FormUID As String) As B1FormVariables
        Get
            If _UserVariables.ContainsKey(FormUID) Then
                Return _UserVariables(FormUID)
            End If
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Removing and then adding replaces any entry with the same FormUID; Hashtable.Add alone would
    ''' throw ArgumentException on a duplicate key.
    ''' </summary>
    Public Sub Add(ByVal formVar As B1FormVariables)
        If _UserVariables.ContainsKey(formVar.FormUID) Then
            _UserVariables.Remove(formVar.FormUID)
            _UserVariables.Add(formVar.FormUID, formVar)
        Else
            _UserVariables.Add(formVar.FormUID, formVar)
        End If

    End Sub

    Public Sub Remove(ByVal formUID As String)
        If _UserVariables.ContainsKey(formUID) Then
            _UserVariables(formUID) = Nothing
            _UserVariables.Remove(formUID)
        End If

    End Sub
End Class

Public Class B1FormVariables

    Private _variables As Hashtable = New Hashtable()

    Public ReadOnly Property FormUID As String
    Public Sub New(ByVal formUID As String)
        Me._FormUID = formUID
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _variables.Count
        End Get
    End Property

    Public ReadOnly Property Item(Key As Object) As B1FormVariable
        Get
            If _variables.ContainsKey(Key) Then
                Return _variables(Key)
            End If

            Return Nothing
        End Get
    End Property

    Public Sub Add(ByVal Obj As B1FormVariable)
        If _variables.ContainsKey(Obj.Name) Then
            _variables.Remove(Obj.Name)
            _variables.Add(Obj.Name, Obj)
        Else
            _variables.Add(Obj.Name, Obj)
        End If

    End Sub
    ''' <summary>
    ''' Creates and stores a new variable only when the name is unused, and returns it so the caller
    ''' can fill it in; a second call with the same name throws instead of replacing.
    ''' </summary>
    Public Function Add(ByVal ObjName As String) As B1FormVariable
        If _variables.ContainsKey(ObjName) Then
            Throw New Exception(ObjName + " is already existed.")
        Else
            Dim variable As New B1FormVariable(ObjName)
            Me._variables.Add(variable.Name, variable)
            Return variable
        End If
    End Function

    Public Sub Remove(ByVal Name As String)
        If _variables.ContainsKey(Name) Then
            _variables.Remove(Name)
        End If
    End Sub

End Class
