Imports Microsoft.MetadirectoryServices
''' <summary>
''' The sync engine calls Initialize before the other entry points, so the fields below are filled
''' from the configuration file before any export flow or deprovision reads them. Only export
''' attribute flows and deprovisioning do work here.
''' </summary>
Public Class MAExtensionObject
    Implements IMASynchronization
    'In same cases you will want to have win mms object as the main entry.  It is then, it is recommended 
    'that you create property / class variables and set them within the .Initialize() method.

    Private ExtUPNsuffix As String
    ''' <summary>
    ''' Appended directly after the employee id to form the mail address and the E= part of the
    ''' certificate mapping, so any separator must be in the configured text.
    ''' </summary>
    Private ExtMailDomain As String
    ''' <summary>
    ''' Full DN of the container that deprovisioned users are moved into, built in Initialize.
    ''' </summary>
    Private ExtDisabledUsersContainer As String
    ''' <summary>
    ''' Issuer DN placed after &lt;I&gt; in altSecurityIdentities.
    ''' </summary>
    Private CA_DN As String
    ''' <summary>
    ''' Subject prefix placed after &lt;S&gt;, ahead of the CN and E components.
    ''' </summary>
    Private CASubject As String

    Public Sub Initialize() Implements IMASynchronization.Initialize
        Dim dname As String
        Dim configNode As System.Xml.XmlNode
        Dim configdoc As New System.Xml.XmlDocument()
        Dim xmlSuffix As XmlNode
        Dim xmlMailDomain As XmlNode
        Dim XmlCA_DN As XmlNode
        Dim XmlCASubject As XmlNode
        Dim filePath As String
        filePath = Utils.ExtensionsDirectory
        ' The file is read from the engine's extensions directory. Every element read below must
        ' exist: a missing one yields Nothing and reading its InnerText makes Initialize throw.
        configdoc.Load(filePath + "\IDMGTprov.xml")
        Dim container As XmlNode = configdoc.SelectSingleNode("rules-extension-properties/account-provisioning/container")

        xmlSuffix = container.SelectSingleNode("Ext-upn-suffix")
        ExtUPNsuffix = xmlSuffix.InnerText
        xmlMailDomain = container.SelectSingleNode("ExtMailDomain")
        ExtMailDomain = xmlMailDomain.InnerText
        XmlCA_DN = container.SelectSingleNode("issuing-CA-dn")
        CA_DN = XmlCA_DN.InnerText
        XmlCASubject = container.SelectSingleNode("CA-subject-prefix")
        CASubject = XmlCASubject.InnerText

        configNode = container.SelectSingleNode("external-root")
        dname = configNode.InnerText
        configNode = container.SelectSingleNode("disabled-users")
        ' The container name is joined to the root text, so "OU=Disabled" and "DC=ext,DC=com" give
        ' "OU=Disabled,DC=ext,DC=com".
        ExtDisabledUsersContainer = configNode.InnerText + "," + dname

    End Sub

    Public Sub Terminate() Implements IMASynchronization.Terminate
    End Sub

    ' it is cruicial to understand that the MVEntry, CSEntry, and RunStepArgs objects are actually references to 
    'a pointer structure within the Unmanaged FIM code.  This is why we can set variables value by performing:
    '     sets: MVEntry("someattributname").Value = "something"
    '          gets: strSomeString = MVEntry("SomeAttributeName").Value
    '     as if they are objects, but are not actually objects since we never instantiate, allocate or destroy any 
    '     memory associated with them.  We simply set and consume values from them.
    '
    '     they are strongly typed in that directory and direction of the flow are considered when setting values.  You 
    'can only write to attributes on the receiving end of the flow
    '     Whereas you can read from attributes that exist on the relative source of the flow.

    Public Function ShouldProjectToMV(ByVal csentry As CSEntry, ByRef MVObjectClass As String) As Boolean Implements IMASynchronization.ShouldProjectToMV
        ' Throwing EntryPointNotImplementedException tells the sync engine that this entry point
        ' has no logic here.
        Throw New EntryPointNotImplementedException()
    End Function

    Public Function FilterForDisconnection(ByVal csentry As CSEntry) As Boolean Implements IMASynchronization.FilterForDisconnection
        Throw New EntryPointNotImplementedException()
    End Function

    Public Sub MapAttributesForJoin(ByVal JoinRuleName As String, ByVal csentry As CSEntry, ByRef values As ValueCollection) Implements IMASynchronization.MapAttributesForJoin
        Throw New EntryPointNotImplementedException()
    End Sub

    Public Function ResolveJoinSearch(ByVal JoinResolution As String, ByVal csentry As CSEntry, ByVal rgmventry() As MVEntry, ByRef imventry As Integer, ByRef MVObjectClass As String) As Boolean Implements IMASynchronization.ResolveJoinSearch
        Throw New EntryPointNotImplementedException()
    End Function

    Public Sub MapAttributesForImport(ByVal FlowRuleName As String, ByVal csentry As CSEntry, ByVal mventry As MVEntry) Implements IMASynchronization.MapAttributesForImport
        Throw New EntryPointNotImplementedException()
    End Sub

    Public Sub MapAttributesForExport(ByVal FlowRuleName As String, ByVal mventry As MVEntry, ByVal csentry As CSEntry) Implements IMASynchronization.MapAttributesForExport


        ' Each case must match an export flow rule name exactly. An unmatched name writes nothing.
        Select Case FlowRuleName
            Case "EafUserPrincipalName"
                If mventry("employeeid").IsPresent Then
                    csentry("userPrincipalName").Value = mventry("EmployeeID").Value + ExtUPNsuffix
                End If

            Case "EafMail"
                If mventry("employeeid").IsPresent Then
                    csentry("mail").Value = mventry("employeeID").Value + ExtMailDomain
                End If

            Case "EafUserAccountControlExternal"
                ' enabling a user requires an unsetting of bit by subtraction and disabling 
                'is a bitwise addition
                ' const = USE NORMAL ACCOUNT[None] 512 bitwise addition
                '  const = ACCOUNT DISABLED 2  bitwise addition
                Dim uaC As Long
                ' When the account has no value yet, the flow starts from 512, a normal account.
                If csentry("userAccountControl").IsPresent Then
                    uaC = csentry("userAccountControl").IntegerValue
                Else
                    uaC = 512
                End If
                Select Case mventry("employeeStatus").Value.ToLower
                    Case "active"
                        ' This sets bit 512 and clears bit 2 while keeping the other bits. For
                        ' example, 514 becomes 514 Or 512 = 514, then 514 And -3 = 512.
                        csentry("userAccountControl").IntegerValue = (uaC Or 512) And -3L
                    Case "inactive"
                        ' This only adds bit 2, so 512 becomes 514. Any status other than active
                        ' or inactive writes nothing.
                        csentry("userAccountControl").IntegerValue = uaC Or 2
                End Select

            Case "description"
                If mventry("employeeStatus").IsPresent Then
                    If mventry("employeeStatus").Value.ToLower = "inactive" Then
                        ' The text records when employeeStatus last changed on the metaverse
                        ' object. Active users keep whatever description they already have.
                        csentry("description").Value = "Disabled:" & mventry("employeeStatus").LastContributionTime
                    End If
                End If

            Case "altSecurityIdentities"
                If mventry("employeeid").IsPresent Then
                    Dim CN As String = "CN=" & mventry("employeeid").Value

                    ' For employee id "123" this gives X509:<I>, then CA_DN, then <S>, then
                    ' CASubject, then ",CN=123,E=123" followed by ExtMailDomain.
                    csentry("altSecurityIdentities").Value = "X509:<I>" & CA_DN & "<S>" & CASubject & "," & CN & ",E=" & mventry("employeeid").Value & ExtMailDomain
                    ' Writes the built mapping to the console output.
                    System.Console.Write(csentry("altSecurityIdentities").Value)
                End If


        End Select


    End Sub

    Public Function Deprovision(ByVal csentry As CSEntry) As DeprovisionAction Implements IMASynchronization.Deprovision
        ' Every branch below either reassigns rv or throws, so this initial value is never
        ' returned.
        Dim rv As DeprovisionAction = DeprovisionAction.Disconnect
        Dim dname As String
        Dim uaC As Long
        Dim DN As ReferenceValue
        Dim fimMA As ManagementAgent
        Dim RDN As String
        Select Case csentry.ObjectType
            Case "user"
                If csentry("userAccountControl").IsPresent Then
                    uaC = csentry("userAccountControl").IntegerValue
                Else
                    uaC = 512
                End If
                'set ACCOUNT DISABLED 2  bitwise addition
                csentry("userAccountControl").IntegerValue = uaC Or 2
                ' Consider moving to disabled accounts
                dname = ExtDisabledUsersContainer
                RDN = "CN=" & csentry("cn").Value
                ' The agent is looked up by this exact name and is used only to escape the RDN.
                fimMA = Utils.MAs("External Directory MA")

                ' The escaped RDN is prefixed to the disabled users container, so a cn of "Smith,
                ' J" is escaped before it becomes "CN=Smith\, J,OU=Disabled,...".
                DN = fimMA.EscapeDNComponent(RDN).Concat(dname)
                csentry.DN = DN
                ' The user is renamed into the disabled container and explicitly disconnected,
                ' so the account is kept, disabled, and is not joined again.
                rv = DeprovisionAction.ExplicitDisconnect

            Case "contact"
                ' An explicit disconnect keeps the object from being joined again by the join
                ' rules.
                rv = DeprovisionAction.ExplicitDisconnect

            Case "group"
                rv = DeprovisionAction.ExplicitDisconnect

            Case Else
                ' Any other object type stops deprovisioning with this exception.
                Throw New EntryPointNotImplementedException()

        End Select

        Return rv

    End Function
End Class
