Namespace B1Data

    ''' <summary>
    ''' DataTable 的主键值生成方式，为了实现自定义的主键值生成规则
    ''' SAP中，刚好一级主键值和二级主键值都有相应的方法生成，无需自定义。
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class PrimaryKeyValue
        Implements IPrimaryKeyValue

    End Class
End Namespace
