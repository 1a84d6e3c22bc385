''' <summary>
''' Links a child form XML file to the rectangle item that bounds it on the main form.
''' </summary>
Public Class B1ChildFormSetting
    Private _FileName As String
    Private _rectangleUID As String

    ''' <summary>
    ''' 设置字窗体信息，以了解sap对象关系
    ''' </summary>
    ''' <param name="filename">包含SBO子窗体的信息的xml文件名称</param>
    ''' <param name="rectangleUID">rectangleUID，必须是rectangle或物理框等空间类型，主窗体选择该物理框，sap加载该框包含的所有udf或item空间的对象信息，这样可以修改或完成对子窗体的修改或其他操作</param>
    ''' <remarks>2014-12-09 修改_filename相对路径，任容许在b1addon添加的一个文件夹【later can to be set】中查找文件</remarks>
    Public Sub New(ByVal filename As String, ByVal rectangleUID As String)
        _FileName = filename
        _rectangleUID = rectangleUID
    End Sub

    ''' <summary>
    ''' 名称
    ''' </summary>
    ''' <value></value>
    ''' <returns>相对b1addon的文件路径</returns>
    ''' <remarks></remarks>
    Public Property FileName As String
        Get
            ' The form folder is joined by plain concatenation, so it must end with a path
            ' separator. Assigning this getter's result back to FileName stores the folder
            ' too, and the next read adds it again.
            Return B1Addon.b.FolderForm + _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property

    ''' <summary>
    ''' 名称
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property rectangleUID As String
        Get
            Return _rectangleUID
        End Get
        Set(ByVal value As String)
            _rectangleUID = value
        End Set
    End Property

    ''' <summary>
    ''' 返回对象的filename
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' Returns the bare name as given, without the form folder.
        Return _FileName.ToString
    End Function

End Class
