' Exposes the multicast GPIO manager as the SAP object "multicastgpios", with
' MulticastGpioInterpreter objects as its children. Setting Ready raises a property change, a
' bubbled change and ReadyStateChanged. FillId gives each new child the smallest unused numeric
' id.
Imports SeltaVo.Pathfinder.MulticastGpio
Imports SeltaVo.ComponentModel

Namespace Sap2
	<SapObjectAttribute("multicastgpios", False, False)> _
	<SapSubObjectListAttribute(GetType(MulticastGpioInterpreter))> _
	Public Class MulticastGpioManager
		Inherits SapObjectManagerBase(Of MulticastGpioInterpreter)
		Implements IManager, ISupplyParentalId

		Private Shared sm_IdentifyingPropertyName As String = "id"

		Private m_Ready As Boolean = False

		<SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)> _
		Public Property Ready() As Boolean Implements IManager.Ready
			Get
				Return m_Ready
			End Get
			Set(value As Boolean)
				If m_Ready <> value Then
					m_Ready = value
					' This line is only reached when the value changed, so the old value is the
					' negation of the new one.
					OnPropertyChanged(New PropertyChangedEventArgs(Of Boolean)("Ready", Not Ready, Ready))

					OnBubblePropertyChanged(New BubblePropertyChangedEventArgs(Of Boolean)(Me, "Ready", Not Ready, Ready))
					RaiseEvent ReadyStateChanged(Me, New ReadyStateChangedEventArgs(value))
				End If
			End Set
		End Property

		<SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO)> _
		Public ReadOnly Property DataStoreRunning() As Boolean
			Get
				' Constant True, so the host's ProcessSapInit takes its success branch.
				Return True
			End Get
		End Property

		Public Event PropertyChanged As PropertyChangedEventHandler

		Public Event ReadyStateChanged As EventHandler(Of ReadyStateChangedEventArgs) Implements IManager.ReadyStateChanged

		Private Sub OnPropertyChanged(ByVal propertyChangedEventArgs As PropertyChangedEventArgs(Of Boolean))
			RaiseEvent PropertyChanged(Me, propertyChangedEventArgs)
		End Sub

		Public Sub New(Optional ByVal databaseFile As String = "", Optional ByVal seedFile As String = "")
		End Sub

		''' <summary>
		''' A new interpreter gets the lowest number that no interpreter of this manager has as its id.
		''' </summary>
		Public Sub FillId(ByVal objectToId As INeedIdFromParent) Implements ISupplyParentalId.FillId
			Dim ids As List(Of String) = Me.Select(Function(i) i.SapId).ToList()
			' Range(0, Count + 1) holds one more number than there are ids, so a free number
			' always exists. Example: ids 0, 1 and 3 give the range 0 to 3 and the new id 2, and a
			' manager with no children gives 0.
			objectToId.SetId(Enumerable.Range(0, ids.Count + 1).First(Function(n) Not ids.Contains(n.ToString())).ToString())
		End Sub
	End Class
End Namespace
