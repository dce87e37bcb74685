Imports System.IO
Imports Microsoft.MetadirectoryServices

''' <summary>
''' Plays the sync engine's part for one call of a management agent's rules extension:
''' SyncRun "&lt;MA name&gt;" export &lt;flow rule name&gt; [mv.&lt;attribute&gt;=&lt;value&gt; …] [cs.&lt;attribute&gt;=&lt;value&gt; …]
''' SyncRun "&lt;MA name&gt;" deprovision &lt;object type&gt; [cs.&lt;attribute&gt;=&lt;value&gt; …]
''' </summary>
Public Module SyncRun
    Function Main(args As String()) As Integer
        Try
            Dim action As DeprovisionAction? = Nothing
            Dim csentry As CSEntry = Run(args, action)
            If action.HasValue Then Console.WriteLine("Action: " & action.Value.ToString())
            If csentry.DN IsNot Nothing Then Console.WriteLine("DN: " & csentry.DN.ToString())
            For Each attribute As Attrib In csentry.Attributes
                If attribute.IsPresent Then Console.WriteLine(attribute.Name & ": " & attribute.Value)
            Next
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.GetType().Name & ": " & ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Configures both management agents and creates the rules extension of the named one.
    ''' </summary>
    Public Function CreateExtension(maName As String) As IMASynchronization
        Utils.MAs("Infrastructure Directory MA") = New ManagementAgent()
        Utils.MAs("External Directory MA") = New ManagementAgent()
        Select Case maName
            Case "Infrastructure Directory MA"
                Return New Mms_ManagementAgent_InfrastructureDirectoryADMA.MAExtensionObject()
            Case "External Directory MA"
                Return New Mms_ManagementAgent_ExternalDirectoryADMA.MAExtensionObject()
            Case Else
                Throw New ArgumentException("No management agent is named " & maName)
        End Select
    End Function

    ''' <summary>
    ''' Builds the entries from the arguments, runs one export flow or Deprovision between Initialize
    ''' and Terminate, and returns the connector space entry.
    ''' </summary>
    Public Function Run(args As String(), ByRef action As DeprovisionAction?) As CSEntry
        If args.Length < 3 Then Throw New ArgumentException("Usage: SyncRun ""<MA name>"" export <flow rule name>|deprovision <object type> [mv.<attribute>=<value> …] [cs.<attribute>=<value> …]")
        Dim mventry As New MVEntry()
        Dim csentry As New CSEntry(If(args(1) = "deprovision", args(2), "user"))
        For Each pair As String In args.Skip(3)
            Dim nameAndValue As String() = Mid(pair, 4).Split({"="c}, 2)
            If pair.StartsWith("mv.") AndAlso nameAndValue.Length = 2 Then
                mventry(nameAndValue(0)).Value = nameAndValue(1)
            ElseIf pair.StartsWith("cs.") AndAlso nameAndValue.Length = 2 Then
                csentry(nameAndValue(0)).Value = nameAndValue(1)
            Else
                Throw New ArgumentException("Expected mv.<attribute>=<value> or cs.<attribute>=<value>: " & pair)
            End If
        Next

        Dim extension As IMASynchronization = CreateExtension(args(0))
        extension.Initialize()
        ' What the extension writes to the console comes out on a line of its own.
        Dim stdout As TextWriter = Console.Out, extensionOutput As New StringWriter()
        Console.SetOut(extensionOutput)
        Try
            Select Case args(1)
                Case "export"
                    extension.MapAttributesForExport(args(2), mventry, csentry)
                Case "deprovision"
                    action = extension.Deprovision(csentry)
                Case Else
                    Throw New ArgumentException("Expected export or deprovision: " & args(1))
            End Select
        Finally
            Console.SetOut(stdout)
            If extensionOutput.ToString() <> "" Then Console.WriteLine(extensionOutput.ToString())
        End Try
        extension.Terminate()
        Return csentry
    End Function
End Module
