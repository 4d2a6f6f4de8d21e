' Stand-in for the CAD system's automation objects (namespaces INFITF, ProductStructureTypeLib,
' MECMOD, SPATypeLib). It counts as running while the environment variable CATIA_DOCUMENTS is set;
' its value lists, ";"-separated, the documents open at start. Documents are XML files of its own:
' a .CATProduct is <Product PartNumber Revision> with <Instance Name File/> and
' <Contact First Second/> (instance paths such as "SUB.1/P-2.1"), a .CATPart is
' <Part PartNumber Revision/>; referenced files are found beside the product.
Imports System.Runtime.InteropServices

Namespace INFITF

    <ProgId("CATIA.Application")>
    Public Class Application
        ' All instances share one session.
        Private Shared session As Session

        Public Sub New()
            Dim listed = Environment.GetEnvironmentVariable("CATIA_DOCUMENTS")
            If listed Is Nothing Then Throw New InvalidOperationException("CATIA is not running")
            If session Is Nothing Then
                session = New Session
                For Each entry In listed.Split(";"c).Where(Function(s) s.Trim() <> "")
                    session.Documents.Open(entry.Trim(), True)
                Next
            End If
        End Sub

        Public ReadOnly Property Documents As Documents
            Get
                Return session.Documents
            End Get
        End Property

        Public ReadOnly Property ActiveDocument As Document
            Get
                Return session.Documents.Active
            End Get
        End Property

        Public ReadOnly Property Windows As Windows
            Get
                Return session.Windows
            End Get
        End Property

        Public ReadOnly Property SystemConfiguration As New SystemConfiguration
    End Class

    Friend Class Session
        Public ReadOnly Windows As New Windows
        Public ReadOnly Documents As New Documents(Me)
    End Class

    Public Class SystemConfiguration
        ''' <summary>
        ''' These levels are fixed here at 5, 32 and 1, whereas CATIA reports the level of its own
        ''' installation.
        ''' </summary>
        Public ReadOnly Property Version As Integer = 5
        Public ReadOnly Property Release As Integer = 32
        Public ReadOnly Property ServicePack As Integer = 1
    End Class

    Public Class Windows
        ''' <summary>
        ''' Settable here, and raised only by Documents.Open; in CATIA, Windows.Count is read-only
        ''' and follows the windows actually open.
        ''' </summary>
        Public Property Count As Integer
    End Class

    Public Class Documents
        Implements IEnumerable

        Private ReadOnly session As Session
        Private ReadOnly list As New List(Of Document)
        Friend Active As Document

        Friend Sub New(session As Session)
            Me.session = session
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.ToList().GetEnumerator()
        End Function

        ''' <summary>Opens the document, and first what it references, in one new window; it
        ''' becomes the active document.</summary>
        Public Function Open(fileName As String) As Document
            Return Open(fileName, False)
        End Function

        ' A document listed at start whose file does not exist is a new one, never saved.
        Friend Function Open(fileName As String, listedAtStart As Boolean) As Document
            Dim doc = Load(fileName, listedAtStart)
            session.Windows.Count += 1
            Active = doc
            Return doc
        End Function

        Private Function Load(fileName As String, isNewWhenMissing As Boolean) As Document
            Dim full = Path.GetFullPath(fileName.Replace("\", "/"))
            Dim known = list.FirstOrDefault(Function(d) d.FullName = full)
            If known IsNot Nothing Then Return known
            Dim doc As Document
            If Not File.Exists(full) AndAlso isNewWhenMissing Then
                doc = If(full.EndsWith(".CATProduct", StringComparison.OrdinalIgnoreCase), New ProductStructureTypeLib.ProductDocument, New MECMOD.PartDocument)
                doc.Init(full, Nothing, Me)
            Else
                Dim xml As New XmlDocument
                xml.LoadXml(File.ReadAllText(full))
                doc = If(xml.DocumentElement.Name = "Product", New ProductStructureTypeLib.ProductDocument, New MECMOD.PartDocument)
                For Each inst As XmlElement In xml.DocumentElement.SelectNodes("Instance")
                    Load(Path.Combine(Path.GetDirectoryName(full), inst.GetAttribute("File")), False)
                Next
                doc.Init(full, xml, Me)
            End If
            list.Add(doc)
            Return doc
        End Function

        Friend Function Find(fullName As String) As Document
            Return list.First(Function(d) d.FullName = fullName)
        End Function
    End Class

    Public MustInherit Class Document
        Private loadedText As String
        Friend Xml As XmlElement
        Friend Docs As Documents
        Private root As ProductStructureTypeLib.Product

        Public ReadOnly Property FullName As String

        Friend Sub Init(fullName As String, xml As XmlDocument, docs As Documents)
            _FullName = fullName
            Me.Docs = docs
            If xml IsNot Nothing Then
                loadedText = File.ReadAllText(fullName)
                Me.Xml = xml.DocumentElement
            Else
                Me.Xml = New XmlDocument().CreateElement("Part")
                Me.Xml.SetAttribute("PartNumber", IO.Path.GetFileNameWithoutExtension(fullName))
            End If
            root = New ProductStructureTypeLib.Product(Me.Xml.GetAttribute("PartNumber"), Me, Me, Nothing)
        End Sub

        ''' <summary>The folder of the file; "" for a document never saved.</summary>
        Public ReadOnly Property Path As String
            Get
                Return If(loadedText Is Nothing, "", IO.Path.GetDirectoryName(FullName))
            End Get
        End Property

        ''' <summary>False once the file differs from what was opened.</summary>
        Public ReadOnly Property Saved As Boolean
            Get
                Return loadedText IsNot Nothing AndAlso File.Exists(FullName) AndAlso File.ReadAllText(FullName) = loadedText
            End Get
        End Property

        Public ReadOnly Property Product As ProductStructureTypeLib.Product
            Get
                Return root
            End Get
        End Property

        Public Function GetWorkbench(name As String) As Object
            ' Only SPAWorkbench is known here and any other name throws, where CATIA also offers
            ' its other workbenches.
            If name <> "SPAWorkbench" Then Throw New ArgumentException("Unknown workbench " & name)
            Return New SPATypeLib.SPAWorkbench(Me)
        End Function
    End Class

End Namespace

Namespace ProductStructureTypeLib

    Public Class ProductDocument
        Inherits INFITF.Document
    End Class

    ''' <summary>A document's root product, or an instance in the context of its owner.</summary>
    Public Class Product
        Private ReadOnly reference As Product
        Private ReadOnly doc As INFITF.Document
        Private children As Products

        Public ReadOnly Property Name As String
        Public ReadOnly Property Parent As Object

        Friend Sub New(name As String, doc As INFITF.Document, parent As Object, reference As Product)
            _Name = name
            Me.doc = doc
            _Parent = parent
            Me.reference = If(reference, Me)
        End Sub

        Public ReadOnly Property ReferenceProduct As Product
            Get
                Return reference
            End Get
        End Property

        Public ReadOnly Property Revision As String
            Get
                Return reference.doc.Xml.GetAttribute("Revision")
            End Get
        End Property

        ' Created once, so the same instance is always the same object.
        Public ReadOnly Property Products As Products
            Get
                If children Is Nothing Then
                    children = New Products(Me)
                    Dim refDoc = reference.doc
                    For Each inst As XmlElement In refDoc.Xml.SelectNodes("Instance")
                        Dim file = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(refDoc.FullName), inst.GetAttribute("File")))
                        children.List.Add(New Product(inst.GetAttribute("Name"), Nothing, children, refDoc.Docs.Find(file).Product))
                    Next
                End If
                Return children
            End Get
        End Property

        ' The instance reached by a path of instance names such as "SUB.1/P-2.1".
        Friend Function Descendant(instancePath As String) As Product
            Dim found = Me
            For Each segment In instancePath.Split("/"c)
                found = found.Products.List.First(Function(c) c.Name = segment)
            Next
            Return found
        End Function

        Friend ReadOnly Property ContactElements As XmlNodeList
            Get
                Return reference.doc.Xml.SelectNodes("Contact")
            End Get
        End Property
    End Class

    Public Class Products
        Implements IEnumerable

        Friend ReadOnly List As New List(Of Product)

        Public ReadOnly Property Parent As Product

        Friend Sub New(owner As Product)
            _Parent = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

End Namespace

Namespace MECMOD

    Public Class PartDocument
        Inherits INFITF.Document
    End Class

End Namespace

Namespace SPATypeLib

    Public Enum CatClashInterferenceType
        catClashInterferenceTypeContact = 1
    End Enum

    Public Enum CatConflictType
        catConflictTypeContact = 1
    End Enum

    Public Class SPAWorkbench
        Private ReadOnly doc As INFITF.Document

        Friend Sub New(doc As INFITF.Document)
            Me.doc = doc
        End Sub

        Public ReadOnly Property Clashes As New Clashes(Me)

        Friend ReadOnly Property Document As INFITF.Document
            Get
                Return doc
            End Get
        End Property
    End Class

    Public Class Clashes
        Private ReadOnly workbench As SPAWorkbench

        Friend Sub New(workbench As SPAWorkbench)
            Me.workbench = workbench
        End Sub

        Public Function Add() As Clash
            Return New Clash(workbench.Document.Product)
        End Function
    End Class

    ''' <summary>A clash analysis of the whole product; the contacts come from the documents'
    ''' Contact elements.</summary>
    Public Class Clash
        Private ReadOnly root As ProductStructureTypeLib.Product

        Public Property InterferenceType As CatClashInterferenceType
        Public ReadOnly Property Conflicts As New Conflicts

        Friend Sub New(root As ProductStructureTypeLib.Product)
            Me.root = root
        End Sub

        Public Sub Compute()
            Conflicts.List.Clear()
            ' Conflicts here come only from the documents' Contact elements, and only for the
            ' contact type; CATIA computes them from the geometry. Any other InterferenceType,
            ' including the unset 0, leaves the list empty here.
            If InterferenceType = CatClashInterferenceType.catClashInterferenceTypeContact Then Collect(root)
        End Sub

        Private Sub Collect(owner As ProductStructureTypeLib.Product)
            For Each c As XmlElement In owner.ContactElements
                Conflicts.List.Add(New Conflict(owner.Descendant(c.GetAttribute("First")), owner.Descendant(c.GetAttribute("Second"))))
            Next
            For Each child As ProductStructureTypeLib.Product In owner.Products
                Collect(child)
            Next
        End Sub
    End Class

    Public Class Conflicts
        Friend ReadOnly List As New List(Of Conflict)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>1-based.</summary>
        Public Function Item(index As Integer) As Conflict
            Return List(index - 1)
        End Function
    End Class

    Public Class Conflict
        Public ReadOnly Property FirstProduct As ProductStructureTypeLib.Product
        Public ReadOnly Property SecondProduct As ProductStructureTypeLib.Product
        ''' <summary>
        ''' Always contact here; in CATIA a conflict can also be a clash or a clearance.
        ''' </summary>
        Public ReadOnly Property Type As CatConflictType = CatConflictType.catConflictTypeContact

        Friend Sub New(first As ProductStructureTypeLib.Product, second As ProductStructureTypeLib.Product)
            _FirstProduct = first
            _SecondProduct = second
        End Sub
    End Class

End Namespace
