' Stand-in for the sync engine's API (Microsoft.MetadirectoryServices): the engine is a Windows
' server product and its API assembly ships only with it. Only what the rules extensions call.

''' <summary>
''' The entry points the engine calls on a management agent's rules extension.
''' </summary>
Public Interface IMASynchronization
    Sub Initialize()
    Sub Terminate()
    Function ShouldProjectToMV(csentry As CSEntry, ByRef MVObjectType As String) As Boolean
    Function FilterForDisconnection(csentry As CSEntry) As Boolean
    Sub MapAttributesForJoin(FlowRuleName As String, csentry As CSEntry, ByRef values As ValueCollection)
    Function ResolveJoinSearch(joinCriteriaName As String, csentry As CSEntry, rgmventry() As MVEntry, ByRef imventry As Integer, ByRef MVObjectType As String) As Boolean
    Sub MapAttributesForImport(FlowRuleName As String, csentry As CSEntry, mventry As MVEntry)
    Sub MapAttributesForExport(FlowRuleName As String, mventry As MVEntry, csentry As CSEntry)
    Function Deprovision(csentry As CSEntry) As DeprovisionAction
End Interface

''' <summary>
''' Thrown by an entry point that has no logic in the rules extension.
''' </summary>
Public Class EntryPointNotImplementedException
    Inherits Exception
End Class

''' <summary>
''' What the engine does with a connector space object after Deprovision.
''' </summary>
Public Enum DeprovisionAction
    Disconnect
    ExplicitDisconnect
    Delete
End Enum

''' <summary>
''' The values a join flow rule gives; the rules extensions only name it.
''' </summary>
Public Class ValueCollection
End Class

''' <summary>
''' The engine's settings: the configured management agents and the rules extensions folder.
''' </summary>
Public NotInheritable Class Utils
    ''' <summary>
    ''' The configured management agents by name; a name that is not configured throws.
    ''' </summary>
    Public Shared ReadOnly Property MAs As New Dictionary(Of String, ManagementAgent)

    ''' <summary>
    ''' The folder that holds the rules extensions and IDMGTprov.xml, with no trailing separator.
    ''' </summary>
    Public Shared Property ExtensionsDirectory As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar)
End Class
