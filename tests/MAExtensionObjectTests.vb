' Tests that drive both rules extensions through SyncRun.Run, the same path the example host
' takes: the arguments become a metaverse and a connector space entry, CreateExtension registers
' both management agents in Utils.MAs and picks the extension, and each test reads the outcome
' back from the returned connector space entry. Because Utils is shared state, and one test points
' ExtensionsDirectory elsewhere for a while, tests must not run in parallel. The settings come
' from the IDMGTprov.xml that ships in Utils.ExtensionsDirectory.
Imports System.IO
Imports System.Xml
Imports Microsoft.MetadirectoryServices
Imports Xunit

' Utils is shared by every test.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs both rules extensions as the example does, on the shipped Extensions/IDMGTprov.xml.
''' </summary>
Public Class MAExtensionObjectTests
    Const Infrastructure As String = "Infrastructure Directory MA"
    Const External As String = "External Directory MA"

    ''' <summary>
    ''' Passes Nothing for the ByRef action, so a deprovision result is thrown away; tests that
    ''' check the action call SyncRun.Run directly.
    ''' </summary>
    Private Shared Function Run(ParamArray args As String()) As CSEntry
        Return SyncRun.Run(args, Nothing)
    End Function

    <Theory>
    <InlineData(Infrastructure, "EafUserPrincipalName", "userPrincipalName", "1001@corp.example.com")>
    <InlineData(Infrastructure, "EafMail", "mail", "1001@corp.example.com")>
    <InlineData(External, "EafUserPrincipalName", "userPrincipalName", "1001@partners.example.com")>
    <InlineData(External, "EafMail", "mail", "1001@partners.example.com")>
    <InlineData(External, "altSecurityIdentities", "altSecurityIdentities", "X509:<I>CN=Example Issuing CA,DC=corp,DC=example,DC=com<S>C=US,O=Example,CN=1001,E=1001@partners.example.com")>
    Sub ExportFlowsBuildFromEmployeeIdOnly(ma As String, flow As String, attribute As String, expected As String)
        ' The first call gives only employeeID 1001 and expects the full value built from it. The
        ' second gives no employeeID but a connector space value of "kept", and expects the flow
        ' to leave that value as it is.
        Assert.Equal(expected, Run(ma, "export", flow, "mv.employeeID=1001")(attribute).Value)
        Assert.Equal("kept", Run(ma, "export", flow, "cs." & attribute & "=kept")(attribute).Value)
    End Sub

    <Theory>
    <InlineData(Infrastructure, "EafUserAccountControlInternal", "active", "514", "512")>
    <InlineData(Infrastructure, "EafUserAccountControlInternal", "inactive", "512", "514")>
    <InlineData(Infrastructure, "EafUserAccountControlInternal", "inactive", Nothing, "514")>
    <InlineData(Infrastructure, "EafUserAccountControlInternal", "leave", Nothing, Nothing)>
    <InlineData(External, "EafUserAccountControlExternal", "active", "514", "512")>
    <InlineData(External, "EafUserAccountControlExternal", "inactive", "512", "514")>
    <InlineData(External, "EafUserAccountControlExternal", "inactive", Nothing, "514")>
    <InlineData(External, "EafUserAccountControlExternal", "leave", Nothing, Nothing)>
    Sub UserAccountControlFollowsEmployeeStatus(ma As String, flow As String, status As String, before As String, expected As String)
        ' The arguments are built as a list so that cs.userAccountControl is added only when a
        ' starting value is given. For example, "inactive" with no value before still gives 514,
        ' while "leave" with none expects the attribute to stay absent.
        Dim args As New List(Of String) From {ma, "export", flow, "mv.employeeStatus=" & status}
        If before IsNot Nothing Then args.Add("cs.userAccountControl=" & before)
        Assert.Equal(expected, Run(args.ToArray())("userAccountControl").Value)
    End Sub

    <Fact>
    Sub DescriptionStampsInactiveEmployeesOnly()
        ' "Inactive" is written with a capital letter here and should still stamp "Disabled:"
        ' followed by today's short date in the current culture; "active" should leave description
        ' absent.
        Assert.StartsWith("Disabled:" & Date.Today.ToShortDateString(), Run(External, "export", "description", "mv.employeeStatus=Inactive")("description").Value)
        Assert.False(Run(External, "export", "description", "mv.employeeStatus=active")("description").IsPresent)
    End Sub

    <Theory>
    <InlineData(Infrastructure)>
    <InlineData(External)>
    Sub UnknownFlowRuleWritesNothing(ma As String)
        ' Even with both employeeID and employeeStatus set, an unknown flow rule name must leave
        ' every attribute without a value.
        Dim csentry As CSEntry = Run(ma, "export", "EafUnknown", "mv.employeeID=1001", "mv.employeeStatus=inactive")
        Assert.DoesNotContain(csentry.Attributes, Function(attribute) attribute.IsPresent)
    End Sub

    <Theory>
    <InlineData(Infrastructure, "DC=corp,DC=example,DC=com", True)>
    <InlineData(External, "DC=partners,DC=example,DC=com", False)>
    Sub DeprovisionDisablesAndMovesUsers(ma As String, root As String, stamped As Boolean)
        Dim action As DeprovisionAction? = Nothing
        ' The cn contains a comma, so the expected DN shows it escaped as "Smith\, J" and then
        ' joined with the Disabled Users OU and the root of that agent's domain; the description
        ' stamp is expected only for the Infrastructure agent.
        Dim csentry As CSEntry = SyncRun.Run({ma, "deprovision", "user", "cs.cn=Smith, J"}, action)
        Assert.Equal(DeprovisionAction.ExplicitDisconnect, action)
        Assert.Equal("CN=Smith\, J,OU=Disabled Users," & root, csentry.DN.ToString())
        Assert.Equal(514, csentry("userAccountControl").IntegerValue)
        Assert.Equal(stamped, csentry("description").IsPresent AndAlso csentry("description").Value.StartsWith("Disabled:"))
    End Sub

    <Theory>
    <InlineData(Infrastructure, DeprovisionAction.Delete)>
    <InlineData(External, DeprovisionAction.ExplicitDisconnect)>
    Sub DeprovisionActionFollowsObjectType(ma As String, expected As DeprovisionAction)
        ' For each agent, contact and group get the same action, while computer has no branch and
        ' throws.
        For Each objectType As String In {"contact", "group"}
            Dim action As DeprovisionAction? = Nothing
            SyncRun.Run({ma, "deprovision", objectType}, action)
            Assert.Equal(expected, action)
        Next
        Assert.Throws(Of EntryPointNotImplementedException)(Sub() Run(ma, "deprovision", "computer"))
    End Sub

    <Theory>
    <InlineData(Infrastructure)>
    <InlineData(External)>
    Sub InitializeNeedsEverySetting(ma As String)
        ' The shipped folder is saved here so Finally can restore it. A copy of the settings
        ' without disabled-users goes to a fresh temp folder, and Initialize on that copy is
        ' expected to throw NullReferenceException.
        Dim shipped As String = Utils.ExtensionsDirectory
        Dim settings As New XmlDocument()
        settings.Load(Path.Combine(shipped, "IDMGTprov.xml"))
        Dim container As XmlNode = settings.SelectSingleNode("rules-extension-properties/account-provisioning/container")
        container.RemoveChild(container.SelectSingleNode("disabled-users"))
        Utils.ExtensionsDirectory = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Try
            Directory.CreateDirectory(Utils.ExtensionsDirectory)
            settings.Save(Path.Combine(Utils.ExtensionsDirectory, "IDMGTprov.xml"))
            Assert.Throws(Of NullReferenceException)(Sub() SyncRun.CreateExtension(ma).Initialize())
        Finally
            ' Deleting the temp folder and restoring the path lets later tests load the shipped
            ' settings again.
            Directory.Delete(Utils.ExtensionsDirectory, True)
            Utils.ExtensionsDirectory = shipped
        End Try
    End Sub

    <Theory>
    <InlineData(Infrastructure)>
    <InlineData(External)>
    Sub EntryPointsWithoutLogicThrow(ma As String)
        Dim extension As IMASynchronization = SyncRun.CreateExtension(ma)
        ' mvObjectType and values start as Nothing and index as 0, because these entry points take
        ' them ByRef.
        Dim csentry As New CSEntry("user"), mvObjectType As String = Nothing, index As Integer, values As ValueCollection = Nothing
        Assert.Throws(Of EntryPointNotImplementedException)(Function() extension.ShouldProjectToMV(csentry, mvObjectType))
        Assert.Throws(Of EntryPointNotImplementedException)(Function() extension.FilterForDisconnection(csentry))
        Assert.Throws(Of EntryPointNotImplementedException)(Sub() extension.MapAttributesForJoin("join", csentry, values))
        Assert.Throws(Of EntryPointNotImplementedException)(Function() extension.ResolveJoinSearch("join", csentry, {New MVEntry()}, index, mvObjectType))
        Assert.Throws(Of EntryPointNotImplementedException)(Sub() extension.MapAttributesForImport("import", csentry, New MVEntry()))
    End Sub
End Class
