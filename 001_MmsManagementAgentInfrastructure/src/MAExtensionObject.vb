Option Strict Off
Option Explicit On

Imports System
Imports Microsoft.MetadirectoryServices
Imports System.Xml

''' <summary>
''' Supplies the export attribute flows and deprovisioning rules for one directory connector.
''' Initialize must run first, because both MapAttributesForExport and Deprovision read the
''' three fields it fills.
''' </summary>
Public Class MAExtensionObject
    Implements IMASynchronization

    ''' <summary>
    ''' Set only by Initialize and appended unchanged after the employee number to form
    ''' userPrincipalName, so any separator such as "@" has to be part of the configured text.
    ''' </summary>
    Dim IntUPNsuffix As String
    Dim IntMailDomain As String
    Dim IntDisabledUsersContainer As String


    ''' <summary>
    ''' Reads IDMGTprov.xml from the extensions directory. SelectSingleNode returns Nothing for
    ''' a missing element, so a missing container or child element makes the following InnerText
    ''' access throw and stops initialization.
    ''' </summary>
    Sub Initialize() Implements IMASynchronization.Initialize
        Dim configdoc As New XmlDocument
        Dim configdir As String = Utils.ExtensionsDirectory
        configdoc.Load(configdir & "\IDMGTprov.xml")

        Dim container As XmlNode = configdoc.SelectSingleNode("rules-extension-properties/account-provisioning/container")

        Dim configNode As XmlNode
        Dim strContainer As String

        configNode = container.SelectSingleNode("Int-upn-suffix")
        IntUPNsuffix = configNode.InnerText

        configNode = container.SelectSingleNode("IntMailDomain")
        IntMailDomain = configNode.InnerText

        configNode = container.SelectSingleNode("internal-root")
        strContainer = configNode.InnerText

        configNode = container.SelectSingleNode("disabled-users")
        ' The disabled-users text comes before the internal root. For example, "OU=Disabled"
        ' and "DC=a,DC=b" give "OU=Disabled,DC=a,DC=b".
        IntDisabledUsersContainer = configNode.InnerText & "," & strContainer

    End Sub



    Sub Terminate() Implements IMASynchronization.Terminate

    End Sub

    Function ShouldProjectToMV(ByVal csentry As CSEntry, ByRef MVObjectType As String) As Boolean Implements IMASynchronization.ShouldProjectToMV
        Throw New EntryPointNotImplementedException
    End Function

    Function FilterForDisconnection(ByVal csentry As CSEntry) As Boolean Implements IMASynchronization.FilterForDisconnection
        Throw New EntryPointNotImplementedException
    End Function

    Sub MapAttributesForJoin(ByVal FlowRuleName As String, ByVal csentry As CSEntry, ByRef values As ValueCollection) Implements IMASynchronization.MapAttributesForJoin
        Throw New EntryPointNotImplementedException
    End Sub

    Function ResolveJoinSearch(ByVal joinCriteriaName As String, ByVal csentry As CSEntry, ByVal rgmventry() As Microsoft.MetadirectoryServices.MVEntry, ByRef imventry As Integer, ByRef MVObjectType As String) As Boolean Implements IMASynchronization.ResolveJoinSearch
        Throw New EntryPointNotImplementedException
    End Function


    Sub MapAttributesForImport(ByVal FlowRuleName As String, ByVal csentry As CSEntry, ByVal mventry As MVEntry) Implements IMASynchronization.MapAttributesForImport
        Throw New EntryPointNotImplementedException
    End Sub

    Sub MapAttributesForExport(ByVal FlowRuleName As String, ByVal mventry As MVEntry, ByVal csentry As CSEntry) Implements IMASynchronization.MapAttributesForExport
        ' A flow rule name that matches no case writes nothing.
        Select Case FlowRuleName
            Case "EafUserPrincipalName"

                ' If employeeID is absent, the existing userPrincipalName is left as it is
                ' rather than cleared.
                If mventry("employeeID").IsPresent Then
                    csentry("userPrincipalName").Value = mventry("employeeID").Value & IntUPNsuffix
                End If


            Case "EafMail"

                If mventry("employeeID").IsPresent Then
                    ' The mail domain is concatenated the same way as the UPN suffix.
                    csentry("mail").Value = mventry("employeeID").Value & IntMailDomain
                End If


            Case "EafUserAccountControlInternal"
                Dim UAC As Long
                If csentry("userAccountControl").IsPresent Then
                    UAC = csentry("userAccountControl").IntegerValue
                Else
                    ' When the account has no flags yet, 512 is used as the base.
                    UAC = 512
                End If

                Dim status As String
                ' The comparison ignores case. A status other than active or inactive leaves
                ' userAccountControl unchanged.
                status = mventry("employeeStatus").Value.ToLower
                Select Case status
                    Case "active"

                        ' Sets bit 512 and clears bit 2 while keeping the other bits. For
                        ' example, 514 Or 512 gives 514, and And Not 2 then gives 512.
                        csentry("userAccountControl").IntegerValue = (UAC Or 512) And Not (2) 'enable user

                    Case "inactive"

                        ' Sets bit 2 and keeps everything else. For example, 512 becomes 514,
                        ' and 514 stays 514.
                        csentry("userAccountControl").IntegerValue = UAC Or 2
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Users are disabled, renamed into the disabled-users container, stamped in description,
    ''' and explicitly disconnected. Contacts and groups are deleted, and any other object type
    ''' throws.
    ''' </summary>
    Function Deprovision(ByVal csentry As CSEntry) As DeprovisionAction Implements IMASynchronization.Deprovision
        Dim returnvalue As DeprovisionAction = DeprovisionAction.Disconnect
        Select Case csentry.ObjectType
            Case "user"
                Dim UAC As Long

                If csentry("userAccountControl").IsPresent Then
                    UAC = csentry("userAccountControl").IntegerValue
                Else
                    UAC = 512
                End If

                ' Uses the same flag rule as the inactive export flow, so 512 becomes 514.
                csentry("userAccountControl").IntegerValue = UAC Or 2

                ' The new DN keeps the current cn as its RDN. The agent escapes the RDN before
                ' the disabled container from Initialize is appended.
                Dim rdn As String = "CN=" & csentry("cn").Value
                Dim MA As ManagementAgent = Utils.MAs("Infrastructure Directory MA")
                Dim NewDN As ReferenceValue = MA.EscapeDNComponent(rdn).Concat(IntDisabledUsersContainer)
                csentry.DN = NewDN
                ' Records when the connection changed, which keeps a trace on the disabled
                ' object.
                csentry("description").Value = "Disabled:" & csentry.ConnectionChangeTime
                ' ExplicitDisconnect is used instead of Disconnect, which keeps the object
                ' from being rejoined automatically.
                returnvalue = DeprovisionAction.ExplicitDisconnect


            Case "contact", "group"
                returnvalue = DeprovisionAction.Delete
            Case Else
                ' An unexpected object type throws instead of returning the Disconnect
                ' default.
                Throw New EntryPointNotImplementedException()
        End Select
        Return returnvalue

    End Function

End Class
