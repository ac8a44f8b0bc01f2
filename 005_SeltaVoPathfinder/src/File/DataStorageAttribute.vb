Namespace File
    ''' <summary>
    ''' Only one instance may decorate a given property, and overriding properties in derived
    ''' classes do not inherit it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=False)> _
    Public Class DataStorageAttribute
        Inherits Attribute

        ''' <summary>
        ''' Every constructor sets both properties, so an omitted argument becomes False or an empty
        ''' column name.
        ''' </summary>
        Sub New()
            Me.CausesUpdate = False
            Me.DataStoreColumnName = [String].Empty
        End Sub

        Sub New(ByVal causesUpdate As Boolean)
            Me.CausesUpdate = causesUpdate
            Me.DataStoreColumnName = [String].Empty
        End Sub

        Sub New(ByVal causesUpdate As Boolean, ByVal dataStoreColumnName As String)
            Me.CausesUpdate = causesUpdate
            Me.DataStoreColumnName = dataStoreColumnName
        End Sub

        Sub New(ByVal dataStoreColumnName As String)
            Me.CausesUpdate = False
            Me.DataStoreColumnName = dataStoreColumnName
        End Sub

        Public Property CausesUpdate() As Boolean
        ''' <summary>
        ''' Stored as passed, so Nothing can reach it through the string-taking constructors.
        ''' </summary>
        Public Property DataStoreColumnName() As String

    End Class

End Namespace
