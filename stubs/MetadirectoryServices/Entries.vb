' Stand-in for the sync engine's API (Microsoft.MetadirectoryServices): the engine is a Windows
' server product and its API assembly ships only with it. Only what the rules extensions call,
' and what the host needs to create entries.

Imports System.Globalization
Imports System.Text

''' <summary>
''' An object's attributes by name; names compare without case.
''' </summary>
Public MustInherit Class Entry
    Private ReadOnly attribs As New Dictionary(Of String, Attrib)(StringComparer.OrdinalIgnoreCase)

    Default Public ReadOnly Property Item(attributeName As String) As Attrib
        Get
            If Not attribs.ContainsKey(attributeName) Then attribs.Add(attributeName, New Attrib(attributeName))
            Return attribs(attributeName)
        End Get
    End Property

    Public ReadOnly Property Attributes As IEnumerable(Of Attrib)
        Get
            Return attribs.Values
        End Get
    End Property
End Class

''' <summary>
''' A metaverse object.
''' </summary>
Public Class MVEntry
    Inherits Entry
End Class

''' <summary>
''' A connector space object of one management agent.
''' </summary>
Public Class CSEntry
    Inherits Entry

    Public ReadOnly Property ObjectType As String
    Public Property DN As ReferenceValue
    ''' <summary>
    ''' When the entry was connected.
    ''' </summary>
    Public ReadOnly Property ConnectionChangeTime As Date = Date.Now

    Public Sub New(objectType As String)
        Me.ObjectType = objectType
    End Sub
End Class

''' <summary>
''' One attribute of an entry; it is present once it has a value.
''' </summary>
Public Class Attrib
    Private attribValue As String

    Public ReadOnly Property Name As String
    ''' <summary>
    ''' When the value was last set.
    ''' </summary>
    Public ReadOnly Property LastContributionTime As Date

    Public Sub New(name As String)
        Me.Name = name
    End Sub

    Public Property Value As String
        Get
            Return attribValue
        End Get
        Set(value As String)
            attribValue = value
            _LastContributionTime = Date.Now
        End Set
    End Property

    Public Property IntegerValue As Long
        Get
            Return Long.Parse(attribValue, CultureInfo.InvariantCulture)
        End Get
        Set(value As Long)
            Me.Value = value.ToString(CultureInfo.InvariantCulture)
        End Set
    End Property

    Public ReadOnly Property IsPresent As Boolean
        Get
            Return attribValue IsNot Nothing
        End Get
    End Property
End Class

''' <summary>
''' A distinguished name.
''' </summary>
Public Class ReferenceValue
    Private ReadOnly dn As String

    Public Sub New(dn As String)
        Me.dn = dn
    End Sub

    ''' <summary>
    ''' This DN, a comma and the given DN, for example an RDN before its container.
    ''' </summary>
    Public Function Concat(dn As String) As ReferenceValue
        Return New ReferenceValue(Me.dn & "," & dn)
    End Function

    Public Overrides Function ToString() As String
        Return dn
    End Function
End Class

''' <summary>
''' A configured management agent.
''' </summary>
Public Class ManagementAgent
    ''' <summary>
    ''' Escapes the DN special characters in the value of an RDN such as "CN=Smith, J", which
    ''' gives "CN=Smith\, J".
    ''' </summary>
    Public Function EscapeDNComponent(rdn As String) As ReferenceValue
        Dim valueStart As Integer = rdn.IndexOf("="c) + 1
        Dim escaped As New StringBuilder(rdn.Substring(0, valueStart))
        For i As Integer = valueStart To rdn.Length - 1
            Dim c As Char = rdn(i)
            If ",+""\<>;=".IndexOf(c) >= 0 OrElse (i = valueStart AndAlso (c = "#"c OrElse c = " "c)) OrElse (i = rdn.Length - 1 AndAlso c = " "c) Then
                escaped.Append("\"c)
            End If
            escaped.Append(c)
        Next
        Return New ReferenceValue(escaped.ToString())
    End Function
End Class
