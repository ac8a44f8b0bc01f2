Imports SeltaVo.Pathfinder.Sap2

Namespace Diagnostics
    ''' <summary>
    ''' A binary, its arguments and an active flag as a Sap object: setting Active True launches
    ''' the binary, setting it False kills it.
    ''' </summary>
    <SapObject(Initable:=True)>
    Public Class Process
        Inherits SapObject
        Implements IProcess

        Private m_PathToBinary As String = String.Empty
        Private m_CommandLineArguments As String = String.Empty
        Private m_Active As Boolean
        ''' <summary>
        ''' Handle of the process started by the last launch. It is Nothing before any launch and
        ''' after KillBinary.
        ''' </summary>
        Private m_RunningProcess As System.Diagnostics.Process

        ''' <summary>
        ''' Path and arguments stay empty and Active stays False, so nothing is launched.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(pathToBinary As String)
            Me.New(pathToBinary, False, String.Empty)
        End Sub

        Public Sub New(pathToBinary As String, active As Boolean)
            Me.New(pathToBinary, active, String.Empty)
        End Sub

        Public Sub New(pathToBinary As String, commandLineArguments As String)
            Me.New(pathToBinary, False, commandLineArguments)
        End Sub

        ''' <summary>
        ''' Every other constructor ends here. Active is assigned through the property, not the
        ''' field, so passing True launches the binary during construction and raises a property
        ''' change.
        ''' </summary>
        Public Sub New(pathToBinary As String, active As Boolean, commandLineArguments As String)
            m_PathToBinary = pathToBinary
            m_CommandLineArguments = commandLineArguments
            Me.Active = active
        End Sub

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public Property PathToBinary As String Implements IProcess.PathToBinary
            Get
                Return m_PathToBinary
            End Get
            Set(value As String)
                m_PathToBinary = value
                ' The change is raised on every assignment, even an equal one. A running process
                ' keeps its old path until it is relaunched.
                OnSapObjectPropertyChanged(NameOf(PathToBinary))
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public Property CommandLineArguments As String Implements IProcess.CommandLineArguments
            Get
                Return m_CommandLineArguments
            End Get
            Set(value As String)
                m_CommandLineArguments = value
                OnSapObjectPropertyChanged(NameOf(CommandLineArguments))
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.BOL)>
        Public Property Active As Boolean Implements IProcess.Active
            Get
                Return m_Active
            End Get
            Set(value As Boolean)
                ' An equal value returns early, so repeating True does not start a second process
                ' and repeating False does not kill again.
                If value = m_Active Then Return
                m_Active = value
                ' The flag is stored first, then the process is started or killed, and only then
                ' is the change raised.
                If value Then LaunchBinary() Else KillBinary()
                OnSapObjectPropertyChanged(NameOf(Active))
            End Set
        End Property

        Protected Overridable Sub LaunchBinary()
            ' Without the shell, the binary is started directly with the arguments passed as
            ' given. The path and arguments are read at this moment.
            m_RunningProcess = System.Diagnostics.Process.Start(New ProcessStartInfo(m_PathToBinary, m_CommandLineArguments) With {.UseShellExecute = False})
        End Sub

        Protected Overridable Sub KillBinary()
            ' A process that has already exited is not killed. The handle is cleared either way,
            ' so the next launch starts fresh.
            If m_RunningProcess IsNot Nothing AndAlso Not m_RunningProcess.HasExited Then m_RunningProcess.Kill()
            m_RunningProcess = Nothing
        End Sub

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            ' Names match case-insensitively through ToLowerInvariant. Unmatched names go to the
            ' base lookup.
            Select Case propertyName.ToLowerInvariant()
                Case "pathtobinary" : Return PathToBinary
                Case "commandlinearguments" : Return CommandLineArguments
                Case "active" : Return Active
            End Select
            Return GetBasePropertyValueByName(propertyName)
        End Function

        Public Overrides Function SetPropertyValueByName(propertyName As String, value As String) As List(Of String)
            Dim changed As New List(Of String)
            Select Case propertyName.ToLowerInvariant()
                Case "pathtobinary" : PathToBinary = value
                Case "commandlinearguments" : CommandLineArguments = value
                ' CBool accepts "True", "False" and numeric text. Any other text throws
                ' InvalidCastException before the name is reported.
                Case "active" : Active = CBool(value)
                Case Else : Return changed
            End Select
            ' Any recognised name is reported in the caller's spelling, even when the new value
            ' equals the old one.
            changed.Add(propertyName)
            Return changed
        End Function
    End Class
End Namespace
