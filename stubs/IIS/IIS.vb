' Stands in for IIS's ADSI provider, which VB's GetObject("IIS://<machine>/W3SVC/...") reaches on
' Windows (stubs/IIS, not part of Spread). Compiled into Spread.Deployment, this module's
' GetObject wins over Microsoft.VisualBasic's. The metabase is the XML file that the environment
' variable IIS_METABASE names (see metabase.xml): web sites with bindings, state and a ROOT
' virtual directory, which holds the site's virtual directories.
Imports System.Collections
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Friend Module IISMetabase
    ''' <summary>IIS://host/W3SVC (the sites), .../W3SVC/n (a site), .../W3SVC/n/ROOT[/vdir] (a virtual directory).</summary>
    Friend Function GetObject(ByVal PathName As String) As Object
        Dim file As String = Environment.GetEnvironmentVariable("IIS_METABASE")
        If String.IsNullOrEmpty(file) OrElse Not PathName.StartsWith("IIS://", StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception("Cannot create ActiveX component.")
        End If
        Dim parts As String() = PathName.Substring(6).Split("/"c)
        If parts.Length < 2 OrElse Not parts(1).Equals("W3SVC", StringComparison.OrdinalIgnoreCase) Then NotFound()
        Dim doc As XDocument = XDocument.Load(file)
        Dim path As String = "IIS://" & parts(0) & "/W3SVC"
        If parts.Length = 2 Then Return New IISWebService(doc, path)
        Dim node As XElement = Child(doc.Root, "Site", "Number", parts(2))
        If parts.Length = 3 Then Return New IISWebServer(node, path & "/" & parts(2))
        For k As Integer = 3 To parts.Length - 1
            node = Child(node, "VirtualDir", "Name", parts(k))
        Next
        Return New IISWebVirtualDir(file, doc, node.Parent, node, PathName)
    End Function

    Friend Function Child(ByVal parent As XElement, ByVal kind As String, ByVal key As String, ByVal value As String) As XElement
        Dim e As XElement = parent.Elements(kind).FirstOrDefault(Function(x) String.Equals(CStr(x.Attribute(key)), value, StringComparison.OrdinalIgnoreCase))
        If e Is Nothing Then NotFound()
        Return e
    End Function

    Friend Sub NotFound()
        Throw New COMException("The system cannot find the path specified.", &H80070003)
    End Sub
End Module

''' <summary>IIS://host/W3SVC: enumerates the sites.</summary>
Friend Class IISWebService
    Implements IEnumerable
    Private ReadOnly doc As XDocument
    Public ReadOnly Property AdsPath As String

    Sub New(ByVal doc As XDocument, ByVal path As String)
        Me.doc = doc : AdsPath = path
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return doc.Root.Elements("Site").Select(Function(s) New IISWebServer(s, AdsPath & "/" & CStr(s.Attribute("Number")))).GetEnumerator()
    End Function
End Class

''' <summary>IIS://host/W3SVC/n: a site; ServerState 2 = started, 4 = stopped.</summary>
Friend Class IISWebServer
    Public ReadOnly Property AdsPath As String
    Public ReadOnly Property ServerBindings As Object()
    Public ReadOnly Property ServerState As Integer

    Sub New(ByVal site As XElement, ByVal path As String)
        AdsPath = path
        ServerBindings = CStr(site.Attribute("ServerBindings")).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        ServerState = CInt(site.Attribute("ServerState"))
    End Sub
End Class

''' <summary>IIS://host/W3SVC/n/ROOT[/vdir]: properties are read from the file and written back by SetInfo.</summary>
Friend Class IISWebVirtualDir
    Private ReadOnly file As String, doc As XDocument, parent As XElement, adsPath As String
    Private node As XElement   ' Nothing until SetInfo saves a directory made by Create

    Public Property Path As String
    Public Property AccessRead As Boolean
    Public Property AccessWrite As Boolean
    Public Property AccessExecute As Boolean
    Public Property AccessScript As Boolean
    Public Property AuthAnonymous As Boolean
    Public Property AuthNTLM As Boolean
    Public Property AnonymousUserName As String
    Public Property AnonymousPasswordSync As Boolean
    Public Property DefaultDoc As String
    Public Property AppRoot As String
    Public Property AppIsolated As Integer

    ''' <summary>
    ''' Only attributes on this node are read. In the IIS metabase, a virtual directory inherits
    ''' unset properties such as AccessRead from its parents; here missing ones stay False, 0 or
    ''' Nothing, as do all properties of a directory made by Create.
    ''' </summary>
    Sub New(ByVal file As String, ByVal doc As XDocument, ByVal parent As XElement, ByVal node As XElement, ByVal adsPath As String)
        Me.file = file : Me.doc = doc : Me.parent = parent : Me.node = node : Me.adsPath = adsPath
        If node Is Nothing Then Return
        For Each p In GetType(IISWebVirtualDir).GetProperties()
            Dim a As XAttribute = node.Attribute(p.Name)
            If a IsNot Nothing Then p.SetValue(Me, Convert.ChangeType(a.Value, p.PropertyType))
        Next
    End Sub

    ''' <summary>
    ''' className is ignored: the ADSI Create makes an object of the named class, while this stub
    ''' always makes a virtual directory.
    ''' </summary>
    Public Function Create(ByVal className As String, ByVal name As String) As Object
        If node.Elements("VirtualDir").Any(Function(x) String.Equals(CStr(x.Attribute("Name")), name, StringComparison.OrdinalIgnoreCase)) Then
            Throw New COMException("Cannot create a file when that file already exists.", &H800700B7)
        End If
        Return New IISWebVirtualDir(file, doc, node, Nothing, adsPath & "/" & name)
    End Function

    Public Sub Delete(ByVal className As String, ByVal name As String)
        Child(node, "VirtualDir", "Name", name).Remove()
        doc.Save(file)
    End Sub

    ''' <summary>Makes the directory an application (in process when True).</summary>
    Public Sub AppCreate(ByVal inProcess As Boolean)
        AppRoot = "/LM" & adsPath.Substring(adsPath.IndexOf("/"c, 6))
        AppIsolated = If(inProcess, 0, 1)
    End Sub

    Public Sub SetInfo()
        If node Is Nothing Then
            node = New XElement("VirtualDir", New XAttribute("Name", adsPath.Substring(adsPath.LastIndexOf("/"c) + 1)))
            parent.Add(node)
        End If
        For Each p In GetType(IISWebVirtualDir).GetProperties()
            Dim v As Object = p.GetValue(Me)
            If v IsNot Nothing Then node.SetAttributeValue(p.Name, v)
        Next
        doc.Save(file)
    End Sub
End Class
