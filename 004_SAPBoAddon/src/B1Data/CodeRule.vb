' Shared state and string helpers for rules that generate codes for one column of a B1DataTable.
' Subclasses implement NextCode and RefreshCurrenCode; nothing in this class assigns _CurrentCode,
' so its value comes from them. The protected helpers strip the fore part and/or back part from
' the current code, leaving the core to be advanced. FormatString pads the result back to the
' MaskId width.
Namespace B1Data
    Public MustInherit Class CodeRule
        Implements ICodeRule
        Protected _ForePart As String = "" '前置
        Protected _BackPart As String = "" '后置
        Protected _CurrentCode As String
        Protected _FieldName As String
        Protected _Table As B1DataTable
        Protected _FatherCode As String
        ''' <summary>
        ''' Only stored and exposed through AutoRecordCode here; subclasses decide what it controls.
        ''' </summary>
        Protected _AutoRecordCode As Boolean = True '自动记录编码状况
        '编码格式
        Protected MaskId As String = "0000"
        Public MustOverride Function NextCode() As String Implements ICodeRule.NextCode
        Public MustOverride Function NextCode(ByVal ParamArray params() As Object) As String Implements ICodeRule.NextCode
        ''' <summary>
        ''' 刷新最大编码
        ''' </summary>
        Public MustOverride Sub RefreshCurrenCode()
        Public MustOverride Sub RefreshCurrenCode(ByVal Key As Object) Implements ICodeRule.RefreshCurrenCode
        ''' <summary>
        ''' Uses the column's owning table and its column name, matching the other constructor.
        ''' </summary>
        Sub New(ByVal Column As B1DataColumn)
            _Table = Column.Table
            _FieldName = Column.ColumnName
        End Sub
        Sub New(ByVal table As B1DataTable, ByVal FieldName As String)
            _Table = table
            _FieldName = FieldName
        End Sub
        ''' <summary>
        ''' 获取或设置是否自动记录编码状态
        ''' </summary>
        Public Property AutoRecordCode() As Boolean Implements ICodeRule.AutoRecordCode
            Get
                Return Me._AutoRecordCode
            End Get
            Set(ByVal value As Boolean)
                _AutoRecordCode = value
            End Set
        End Property
        ''' <summary>
        ''' 获取当前编码
        ''' </summary>
        Public ReadOnly Property CurrentCode() As String Implements ICodeRule.CurrentCode
            Get
                Return Me._CurrentCode
            End Get
        End Property

        Public ReadOnly Property FieldName() As String Implements ICodeRule.FieldName
            Get
                Return _FieldName
            End Get
        End Property
        ''' <summary>
        ''' 按照格式返回编码
        ''' </summary>
        Protected Function FormatString(ByVal Value As String, ByVal MaskId As String) As String
            ' Padding is the mask's own leading characters, e.g. Value "7" with "0000" gives "000"
            ' & "7" = "0007". A value as long as or longer than the mask, such as "12345", is
            ' returned unchanged.
            If Value.Length < MaskId.Length Then
                Return MaskId.Substring(0, MaskId.Length - Value.Length) & Value.ToString
            Else
                Return Value
            End If
        End Function
        ''' <summary>
        ''' 从当前编码中获取不加前置的编码
        ''' </summary>
        Protected Function getCurrentCodeNoForcPart() As String
            If String.IsNullOrEmpty(CurrentCode) Then Return ""
            If Not String.IsNullOrEmpty(_ForePart) Then

                ' Like with a trailing "*" is a prefix test. With fore part "AB", "AB0012" gives
                ' "0012", while "XY0012" gives "".
                If CurrentCode Like _ForePart & "*" Then
                    Return CurrentCode.Substring(_ForePart.Length, CurrentCode.Length - _ForePart.Length)
                Else
                    Return ""
                End If


            Else
                Return CurrentCode
            End If

        End Function
        ''' <summary>
        ''' 获取不加后置的编码
        ''' </summary>
        Protected Function getCurrentCodeNoBackPart() As String
            If String.IsNullOrEmpty(CurrentCode) Then Return ""
            ' With an empty back part the pattern is "*", so the whole current code is returned.
            If CurrentCode Like "*" & _BackPart Then
                Return CurrentCode.Substring(0, CurrentCode.Length - _BackPart.Length)
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' 获取不加前置和后置的编码
        ''' </summary>
        Protected Function getCurrentCodeNoBothPart() As String
            If String.IsNullOrEmpty(CurrentCode) Then Return ""
            ' Both ends must match before anything is cut. With fore "AB" and back "-X",
            ' "AB0012-X" first loses "-X" to give "AB0012", then "AB" to give "0012".
            If CurrentCode Like _ForePart & "*" & _BackPart Then
                Dim code2 As String
                code2 = CurrentCode.Substring(0, CurrentCode.Length - _BackPart.Length)
                Return code2.Substring(_ForePart.Length, code2.Length - _ForePart.Length)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Changing BackPart or ForePart does not alter CurrentCode, so the strip helpers apply the
        ''' new parts to the existing code.
        ''' </summary>
        Public Property BackPart() As String Implements ICodeRule.BackPart
            Get
                Return _BackPart
            End Get
            Set(ByVal value As String)
                _BackPart = value
            End Set
        End Property

        Public Property ForePart() As String Implements ICodeRule.ForePart
            Get
                Return _ForePart
            End Get
            Set(ByVal value As String)
                _ForePart = value
            End Set
        End Property

    End Class

End Namespace
