' Finds a type's public instance properties. For an interface, a plain reflection call omits
' properties declared on inherited interfaces, so GetPublicProperties walks the
' inherited-interface graph breadth first and merges each interface's properties.
' GetPublicProperty reuses that merged list for interfaces and does a direct lookup otherwise.
Namespace Collections.Concurrent.Indexed.Generic
    Public Module PropertyInfoExtensions
        Public Function GetPublicProperties(ByVal target As Type) _
            As System.Reflection.PropertyInfo()
            ' actualTypes records visited interfaces, so one reached by several paths is read only
            ' once; typeStack is a FIFO queue, which gives the breadth-first order.
            If target.IsInterface Then
                Dim properties As New List(Of System.Reflection.PropertyInfo)
                Dim propertyInfos = target.GetProperties( _
                        System.Reflection.BindingFlags.Instance Or _
                        System.Reflection.BindingFlags.Public Or _
                        System.Reflection.BindingFlags.FlattenHierarchy)
                Dim newProperties = propertyInfos.Where(Function(x) Not properties.Contains(x))
                properties.InsertRange(0, newProperties)
                Dim actualTypes As New List(Of Type)
                Dim typeStack As New Queue(Of Type)
                actualTypes.Add(target)
                typeStack.Enqueue(target)
                Do While typeStack.Count > 0
                    Dim actualTarget As Type = typeStack.Dequeue
                    For Each interfaceFromStack In actualTarget.GetInterfaces
                        If Not actualTypes.Contains(interfaceFromStack) Then
                            actualTypes.Add(interfaceFromStack)
                            typeStack.Enqueue(interfaceFromStack)
                        End If
                    Next
                    propertyInfos = actualTarget.GetProperties( _
                                                System.Reflection.BindingFlags.Instance Or _
                                                System.Reflection.BindingFlags.Public Or _
                                                System.Reflection.BindingFlags.FlattenHierarchy)
                    newProperties = propertyInfos.Where(Function(x) Not properties.Contains(x))
                    ' Each batch goes to the front of the list. Example: for IB inheriting IA, the
                    ' list [IB.P] becomes [IA.Q, IB.P]; the target's own second pass adds nothing.
                    properties.InsertRange(0, newProperties)
                Loop
                Return properties.ToArray

            End If
            Return target.GetProperties( _
                                    System.Reflection.BindingFlags.Instance Or _
                                    System.Reflection.BindingFlags.Public Or _
                                    System.Reflection.BindingFlags.FlattenHierarchy)
        End Function

        ''' <summary>
        ''' For interfaces, the first name match in the merged list wins, so a name declared on both
        ''' IA and IB resolves to IA's property. Returns Nothing when nothing matches.
        ''' </summary>
        Public Function GetPublicProperty(ByVal target As Type, ByVal propertyName As String) _
            As System.Reflection.PropertyInfo
            Dim targetProp As System.Reflection.PropertyInfo = Nothing
            If target.IsInterface Then
                Dim publicProperties = GetPublicProperties(target)
                For Each prop As System.Reflection.PropertyInfo In publicProperties
                    If prop.Name = propertyName Then
                        targetProp = prop
                        Exit For
                    End If
                Next
            Else
                targetProp = target.GetProperty(propertyName, _
                                    System.Reflection.BindingFlags.Instance Or _
                                    System.Reflection.BindingFlags.Public Or _
                                    System.Reflection.BindingFlags.FlattenHierarchy)
            End If
            Return targetProp
        End Function
    End Module
End Namespace
