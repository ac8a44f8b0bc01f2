' Hosts the multicast GPIO manager as a standalone process. Main parses switches, starts up and
' blocks until WaitForExit is set, either by Shutdown or by a failed init, then cleans up.
' ProcessSapInit registers the manager, acknowledges the init and answers Get requests for its
' path.
Imports NLog
Imports SeltaVo.Pathfinder.Sap2


Public Class MulticastGpioManagement
    Inherits PathfinderCore_ManagementBase

	Private Shared sm_Manager_SapObjectName As String = SapObjectInfo.GetSapObjectInfo(GetType(MulticastGpioManager)).Name

	Public Overrides ReadOnly Property Manager_SapObjectName() As String
		Get
			Return sm_Manager_SapObjectName
		End Get
	End Property

	Private Shared sm_Management As MulticastGpioManagement

	Public Sub New(Optional ByVal waitForExit As System.Threading.ManualResetEvent = Nothing)
		MyBase.New(waitForExit)
	End Sub

	Protected Overloads Overrides Function ProcessSapInit(ByVal message As SapMessage) As Boolean
		Dim defaultNs As XNamespace = “”
		Dim mnsName As XName = defaultNs.GetName("m")

		Dim CmdMulticastGpio As MulticastGpioManager = New MulticastGpioManager(databaseFile:="", seedFile:="")

		' On failure the error text and a timestamp are sent home as a Nop, exit code 1 is
		' recorded, and WaitForExit is set so Main proceeds to cleanup.
		If Not CmdMulticastGpio.DataStoreRunning
			SendBackHome(New SapMessage(SapMessage.Operations.Nop, PathfinderCore_ManagementBase.sm_ManagerRequestsName, _
									New List(Of String)({New XElement(mnsName, "Error=""Init failed. Could not start datastore." & Chr(34)).Value, _
														 String.Format("DateTime={0}{1}{0}", Chr(34), DateTime.Now)}), Nothing))

			m_ExitCode = 1

			WaitForExit.Set()
			Return False
		Else
			m_PathfinderCore.AddManager(CmdMulticastGpio)

			AddHandler CmdMulticastGpio.BubblePropertyChanged, AddressOf SapObjectManager_BubblePropertyChanged

			' The ack copies the init message and records the original operation as a system item.
			Dim ackMessage As SapMessage = message.ShallowCopy()
			ackMessage.Operation = SapMessage.Operations.Ack
			ackMessage.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Operation, message.Operation))
			SendBackHome(ackMessage)

			Dim getMessage As SapMessage = ackMessage
			getMessage.Operation = SapMessage.Operations.Get

			' After the ack, the message is run as a Get twice, the second time with a period
			' appended to its object path.
			m_PathfinderCore.Interpreter.ProcessMessage(m_ConnectionHome, getMessage)

			getMessage.ObjectPath &= "."
			m_PathfinderCore.Interpreter.ProcessMessage(m_ConnectionHome, getMessage)

			Return True
		End If
	End Function

	<MTAThread()> _
	Public Shared Sub Main(ByVal args As String())
		sm_Management = New MulticastGpioManagement(Nothing)

		Dim commandLine As New CommandLineParser.CommandLineParser
		With commandLine
			.IgnoreCase = True
			.AcceptEqualSignSyntaxForValueArguments = True
			.AcceptHyphen = True
			.AcceptSlash = True
			.AllowShortSwitchGrouping = True

			' Switch values are bound to attributed members of sm_Management before
			' SetupAndStartup runs.
			.ExtractArgumentAttributes(sm_Management)
			.ParseCommandLine(args)
		End With

		With sm_Management
			.SetupAndStartup()
			.WaitForExit.WaitOne()
			.ShutdownAndCleanup()
		End With

		sm_Management = Nothing
	End Sub

	Public Shared Sub Shutdown()
		sm_Management.WaitForExit.Set()
	End Sub

End Class
