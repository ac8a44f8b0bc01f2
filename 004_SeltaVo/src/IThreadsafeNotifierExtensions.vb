' Sets a property by writing its backing field through reflection under the object's write lock,
' with changing and changed notifications around the write. The changing call runs before the
' write, and its result decides whether the write happens. The changed call afterwards reports the
' previous value and the value the getter now returns. Any exception is logged with the stage
' reached and is not rethrown.
Imports System.Reflection
Imports System.Linq.Expressions
Imports System.Threading
Imports NLog

Public Module IThreadsafeNotifierExtensions
    ''' <summary>
    ''' Created on the first logged failure.
    ''' </summary>
    Private sm_Logger As Logger = Nothing
    ''' <summary>
    ''' Sets a property using the a settable field expression.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="source"></param>
    ''' <param name="propertyExpression"></param>
    ''' <param name="fieldExpression"></param>
    ''' <param name="value"></param>
    ''' <param name="timeout"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetProperty(Of T)(ByVal source As IThreadsafeNotifier, ByVal propertyExpression As Expression(Of Func(Of T)), ByVal fieldExpression As Expression(Of Func(Of T)), ByVal value As T, Optional ByVal timeout As Integer = -1)
        ' The stage reached, reported in the log: 0 for bad expressions, 1 for the first getter
        ' call, 4 for the changing notification, and 5 for the write and everything after it.
        Dim smStep As Integer = 0

        Try
            ' Get the property, so it's name can be found.
            Dim smType As Type = source.GetType
            Dim smMyValue As T = value
            Dim smOldValue As T = Nothing

            Dim smProperty As System.Reflection.PropertyInfo
            Dim smField As System.Reflection.FieldInfo
            ' Expressions such as () => Me.Name and () => m_Name give the property and the field;
            ' anything else fails the DirectCast.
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
            ' Equal old and new values end the call with no events, while an old value of Nothing
            ' always goes ahead.
            If (smOldValue Is Nothing) OrElse (Not smOldValue.Equals(smMyValue)) Then
                smStep = 4
                ' Raise the changing events
                Dim smRaised As Boolean = smType.RaisePropertyChangingEvent(Of T)(source, smProperty.Name, smOldValue, smMyValue)

                smStep = 5
                ' When the changing call returns True, neither the field nor the changed event is
                ' touched.
                If Not smRaised Then
                    ' If the lock is not obtained within timeout, the field keeps its value, yet
                    ' the changed event below still fires with the values read again.
                    If source.ThreadLocker.TryEnterWriteLock(timeout) Then
                        smField.SetValue(source, smMyValue)
                        source.ThreadLocker.ExitWriteLock()
                    End If
                    ' Read the new value
                    Dim smPrevious As T = smOldValue
                    smMyObject = smProperty.GetValue(source, Nothing)
                    smOldValue = DirectCast(smMyObject, T)

                    ' now raise the facts as they exist.
                    smType.RaisePropertyChangedEvent(Of T)(source, smProperty.Name, smPrevious, smOldValue)
                    smStep = 6
                End If

            End If

        Catch ex As Exception
            If sm_Logger Is Nothing Then sm_Logger = LogManager.GetLogger("MeldeBex.IThreadsafeNotifierExtensions")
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
