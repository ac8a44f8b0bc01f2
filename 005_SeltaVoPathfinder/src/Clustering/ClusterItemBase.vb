' Provides the common base for cluster items: each one owns a ClusterItemData and can describe
' itself as one SAP2 Init message. GenerateSap2InitMessages first asks the item for its own init
' property list. If that yields nothing usable, it reflects over the public constructors and fills
' parameters from same-named property values. TestConstructorMessage checks every candidate by
' building a new object from the message and comparing its name-with-id to the original's. The
' candidate with the most properties is kept.
Imports SeltaVo.Pathfinder.Internal
Imports SeltaVo.Pathfinder.Clustering
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Core
Imports SeltaVo.Pathfinder.Sap2
Imports System.Reflection

Namespace Clustering
  Public MustInherit Class ClusterItemBase
    Inherits SapObject
    Implements IClusterItem

    ''' <summary>
    ''' Declared WithEvents so the handler below is wired automatically; reassigning the field, as
    ''' the second constructor does, moves the handler to the new instance.
    ''' </summary>
    Protected WithEvents m_ClusterData As ClusterItemData
    Public Shared sm_Constructor_Request As String = "Constructor"

    Public Sub New()
      MyBase.New()
      m_ClusterData = New ClusterItemData(SynchronizationTypes.ExistenceOnly)
    End Sub

    Public Sub New(synchronizationType As SynchronizationTypes, dateTime As DateTimeOffset)
      ' Runs the parameterless constructor first, so an ExistenceOnly ClusterItemData is created
      ' and then replaced by one with the requested type and timestamp.
      Me.New()
      m_ClusterData = New ClusterItemData(synchronizationType)
      m_ClusterData.LastUpdate = dateTime
    End Sub

    Public Overridable ReadOnly Property ClusterData As ClusterItemData Implements IClusterItem.ClusterData
      Get
        Return m_ClusterData
      End Get
    End Property

    Protected Overridable Sub m_ClusterData_SapObjectPropertyChanged(sender As Object, e As SapObjectPropertyChangedEventArgs) Handles m_ClusterData.SapObjectPropertyChanged
    End Sub

    ''' <summary>
    ''' Returns a list holding either no message, when no candidate rebuilt an equivalent object, or
    ''' exactly one.
    ''' </summary>
    Public Shared Function GenerateSap2InitMessages(item As Clustering.IClusterItem, Optional basePath As String = "", Optional includeLastUpdate As Boolean = False) As List(Of Sap2.SapMessage)
      Dim messageList As New List(Of SapMessage)
      Dim constructorMessages As New List(Of SapMessage)

      Dim maximalMessage As SapMessage = Nothing

      Dim objectName As String
      ' Avoids a doubled separator: a base path already ending in the separator is joined
      ' directly, while an empty base path gets the separator put in front of the object name.
      If basePath.EndsWith(SapMessage.GetObjectSeparator) Then
        objectName = basePath & item.GetSapObjectName
      Else
        objectName = basePath & SapMessage.GetObjectSeparator & item.GetSapObjectName
      End If

      Dim initPropertyInterface As ISpawnSapV2InitProperties = TryCast(item, ISpawnSapV2InitProperties)

      If initPropertyInterface IsNot Nothing Then
        Dim initMessagePropertyList As List(Of String) = initPropertyInterface.GetSapV2InitPropertyList()
        Dim initMessage As New Sap2.SapMessage(Sap2.SapMessage.Operations.Init, objectName, initMessagePropertyList, Nothing)
        ' An init message built from the declared property list is accepted only if it reproduces
        ' an object with the same name and id.
        If TestConstructorMessage(item, initMessage) Then
          constructorMessages.Add(initMessage)
        End If
      End If


      Dim constructors As ConstructorInfo() = item.GetType.GetConstructors()
      ' Reflection is a fallback, used only when the item offered no verified init message.
      If constructorMessages.Count = 0 Then

        For Each c In constructors
          Dim ps As ParameterInfo() = c.GetParameters()
          Dim bCouldBeConstructor As Boolean = True
          Dim sProperties As New List(Of String)

          For Each p In ps
            ' A constructor qualifies only if every parameter has a convertible type and a
            ' non-null property value of the same name. A parameterless constructor yields an
            ' empty property list, which is still tested.
            If LwcpMessageProperty.GetConvertableTypes.Contains(p.ParameterType) Then
              Dim v = item.GetPropertyValueByName(p.Name)
              If v IsNot Nothing Then
                sProperties.Add(New SapMessageProperty(p.Name, v.ToString).ToString())
              Else
                bCouldBeConstructor = False
                Exit For
              End If
            Else
              bCouldBeConstructor = False
              Exit For
            End If

          Next

          If bCouldBeConstructor Then
            Dim tcm As New SapMessage(SapMessage.Operations.Init, objectName, sProperties, Nothing)
            If TestConstructorMessage(item, tcm) Then
              constructorMessages.Add(tcm)
            End If
          End If
        Next
      End If

      'Determine the message with the greatest number of properties
      For Each cm As SapMessage In constructorMessages
        ' Strict less-than keeps the first of equal candidates; for candidates with 2, 3 and 3
        ' properties, the first 3-property message wins.
        If maximalMessage Is Nothing OrElse maximalMessage.PropertyList.Count < cm.PropertyList.Count Then
          maximalMessage = cm
        End If
      Next

      If maximalMessage IsNot Nothing Then
        If includeLastUpdate Then
          maximalMessage.SystemItem_LastUpdate = item.ClusterData.LastUpdate.ToSapDateTimeString
        End If
        messageList.Add(maximalMessage)
      End If

      Return messageList
    End Function

    Public Overridable Function GenerateSap2InitMessages(Optional basePath As String = "", Optional includeLastUpdate As Boolean = False) As List(Of Sap2.SapMessage) Implements IClusterItem.GenerateSap2InitMessages
      Return GenerateSap2InitMessages(Me, basePath, includeLastUpdate)
    End Function

    Public Shared Function TestConstructorMessage(item As Clustering.IClusterItem, message As Sap2.SapMessage) As Boolean
      Dim bTestingSuccess As Boolean = False

      Dim cItemType As Type = item.GetType
      ' Creates a real instance of the item's runtime type from the message, so constructor side
      ' effects happen during this test.
      Dim objCreated = ConstructorParameterMatchList.AttemptCreate(Nothing, message, item.GetType)
      If objCreated IsNot Nothing Then
        Dim sapObj As ISapObject = TryCast(objCreated, ISapObject)
        If sapObj IsNot Nothing Then
          If SapObject.GetSapObjectNameWithId(sapObj) = SapObject.GetSapObjectNameWithId(DirectCast(item, ISapObject)) Then
            bTestingSuccess = True
          End If
        End If
      End If

      Return bTestingSuccess
    End Function

    Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As List(Of ISapObject)
      Dim subObjs As New List(Of ISapObject)
      ' ClusterData is listed ahead of the base class's sub-objects.
      subObjs.Add(ClusterData)
      subObjs.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))
      Return subObjs
    End Function

    ''' <summary>
    ''' Property writes by name are ignored here and report no changed names.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
      Return New List(Of String)
    End Function

    Public Overrides Function GetPropertyValueByName(ByVal PropertyName As String) As Object
      Dim oRet As Object = Nothing

      ' Matches the friendly-name key without regard to case; a null FriendlyName falls through to
      ' the base lookup.
      If String.Equals(PropertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
        oRet = FriendlyName
      End If

      If oRet Is Nothing Then
        oRet = GetBasePropertyValueByName(PropertyName)
      End If

      Return oRet
    End Function

  End Class
End Namespace
