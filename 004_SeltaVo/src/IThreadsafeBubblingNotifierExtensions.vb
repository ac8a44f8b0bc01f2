' Sets a property on an object that raises both ordinary and bubbling change notifications, by
' writing the property's backing field directly under the object's write lock. Changing
' notifications are raised first, and their results can stop the write. Changed notifications are
' raised afterwards with the values read back through the property getter. Failures are logged and
' swallowed, so callers are not told when a set did not happen.
Imports System.Reflection
Imports System.Linq.Expressions
Imports NLog

Public Module IThreadsafeBubblingNotifierExtensions
    ''' <summary>
    ''' Created on the first failure and kept for later ones.
    ''' </summary>
    Private sm_Logger As Logger = Nothing
    ''' <summary>
    ''' Sets a property using the getter to extract the property name and the setter to set the data.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="source"></param>
    ''' <param name="propertyExpression"></param>
    ''' <param name="fieldExpression"></param>
    ''' <param name="value"></param>
    ''' <param name="timeout"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetProperty(Of T)(ByVal source As IThreadsafeBubblingNotifier, ByVal propertyExpression As Expression(Of Func(Of T)), ByVal fieldExpression As Expression(Of Func(Of T)), ByVal value As T, Optional ByVal timeout As Integer = -1)
        ' Records how far the method got so the log shows the stage; for example, a getter that
        ' throws is logged as stage 1.
        Dim smStep As Integer = 0
        Dim smRaised As Boolean

        Try
            ' Get the property, so it's name can be found.
            Dim smType As Type = source.GetType
            Dim smMyValue As T = value
            Dim smOldValue As T = Nothing

            Dim smProperty As System.Reflection.PropertyInfo
            Dim smField As System.Reflection.FieldInfo
            ' Both lambdas must be plain member accesses, the first of a property and the second
            ' of a field. Anything else makes these casts throw, and stage 0 is logged.
            smProperty = DirectCast((DirectCast(propertyExpression.Body, MemberExpression)).Member, PropertyInfo)
            smField = DirectCast((DirectCast(fieldExpression.Body, MemberExpression)).Member, FieldInfo)
            Dim smMyObject As Object

            smStep = 1
            ' Read the original value
            smMyObject = smProperty.GetValue(source, Nothing)

            smStep = 2
            If smMyObject IsNot Nothing Then
                smOldValue = DirectCast(smMyObject, T)
            End If
            smStep = 3
            ' With no old value the set always goes ahead. Otherwise T's Equals decides, so an
            ' equal value raises nothing.
            If (smOldValue Is Nothing) OrElse (Not smOldValue.Equals(smMyValue)) Then
                smStep = 4
                ' Raise the changing events
                smRaised = smType.RaisePropertyChangingEvent(Of T)(source, smProperty.Name, smOldValue, smMyValue)
                Dim smBubbled As Boolean = smType.RaiseBubblePropertyChangingEvent(Of T)(source, smProperty.Name, smOldValue, smMyValue)
                smStep = 5

                ' A True result from either changing call skips the write and all changed events.
                If (Not smRaised) AndAlso (Not smBubbled) Then
                    ' timeout is passed unchanged to TryEnterWriteLock, and is -1 by default. If
                    ' the lock is not obtained, the field keeps its value, but the property is
                    ' still read again and the changed events are still raised.
                    If source.ThreadLocker.TryEnterWriteLock(timeout) Then
                        smField.SetValue(source, smMyValue)
                        source.ThreadLocker.ExitWriteLock()
                    End If
                    ' Read the new value
                    Dim smPrevious As T = smOldValue
                    ' Reading through the getter again makes the changed events report what the
                    ' property now returns, not the value passed in.
                    smMyObject = smProperty.GetValue(source, Nothing)
                    smOldValue = DirectCast(smMyObject, T)

                    ' now raise the facts as they exist.
                    smType.RaisePropertyChangedEvent(Of T)(source, smProperty.Name, smPrevious, smOldValue)
                    smType.RaiseBubblePropertyChangedEvent(Of T)(source, smProperty.Name, smPrevious, smOldValue)
                    smStep = 6
                End If

            End If

        Catch ex As Exception
            If sm_Logger Is Nothing Then sm_Logger = LogManager.GetLogger("MeldeBex.IThreadsafeBubblingNotifierExtensions")
            If sm_Logger IsNot Nothing Then
                If (Not (source Is Nothing)) Then
                    sm_Logger.Log(LogLevel.[Error], "Failed to set property at stage " & smStep.ToString & ":" & source.GetType.Name & "  " & ex.Message)
                Else
                    sm_Logger.Log(LogLevel.Error, "Failed to set property at stage " & smStep.ToString & " - " & ex.Message)
                End If
            End If
        End Try
    End Sub

End Module
