' Stand-in for the PLM server and its IOM client library (namespaces Aras.IOM and Aras.IOME).
' The server URL is the path of a folder: each <name>.xml in it is a database, an <AML> document
' with one <Item type id> per item and its properties as child elements; a File's bytes are in
' vault/<file id>. Every change is written back to the database file at once.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Aras.IOM

    Public Class IomFactory

        Public Shared Function CreateHttpServerConnection(url As String) As HttpServerConnection
            Return New HttpServerConnection(url, Nothing, Nothing, Nothing)
        End Function

        Public Shared Function CreateHttpServerConnection(url As String, db As String, user As String, password As String) As HttpServerConnection
            Return New HttpServerConnection(url, db, user, password)
        End Function

        Public Shared Function CreateInnovator(conn As HttpServerConnection) As Innovator
            Return New Innovator(conn)
        End Function
    End Class

    Public Class HttpServerConnection
        Friend ReadOnly Folder As String
        Private ReadOnly database, user, password As String
        Friend UserId As String

        Friend Sub New(url As String, db As String, user As String, password As String)
            Folder = url
            database = db
            Me.user = user
            Me.password = password
        End Sub

        Public Function GetDatabases() As String()
            Return Directory.GetFiles(Folder, "*.xml").Select(Function(f) Path.GetFileNameWithoutExtension(f)).OrderBy(Function(n) n).ToArray()
        End Function

        Public Function Login() As Item
            If database = "" OrElse Not File.Exists(DbFile) Then Return Item.MakeError(Me, "Database '" & database & "' not found")
            Dim u = Items(Load(), "User").FirstOrDefault(Function(e) Prop(e, "login_name") = user AndAlso Prop(e, "password") = password)
            If u Is Nothing Then Return Item.MakeError(Me, "Authentication failed for " & user)
            UserId = u.GetAttribute("id")
            Return New Item(Me, u.OwnerDocument, New List(Of XmlElement) From {u})
        End Function

        Public Sub Logout()
            UserId = Nothing
        End Sub

        Public Function getUserID() As String
            Return UserId
        End Function

        Friend ReadOnly Property DbFile As String
            Get
                Return Path.Combine(Folder, database & ".xml")
            End Get
        End Property

        Friend ReadOnly Property VaultFile(fileId As String) As String
            Get
                Return Path.Combine(Folder, "vault", fileId)
            End Get
        End Property

        Friend Function Load() As XmlDocument
            Dim doc As New XmlDocument
            doc.Load(DbFile)
            Return doc
        End Function

        ' ---- the server: apply of one request ----

        Friend Function Apply(req As XmlElement) As Item
            Dim db = Load()
            Dim result As New XmlDocument
            result.LoadXml("<Result/>")
            Try
                Dim changed As Boolean = False
                For Each e In ApplyOne(db, req, changed)
                    result.DocumentElement.AppendChild(Render(e, req, result))
                Next
                If changed Then db.Save(DbFile)
            Catch ex As ServerException
                Return Item.MakeError(Me, ex.Message)
            End Try
            ' In this stub, a get that finds nothing gives an empty result that is not an error,
            ' so getItemCount is 0. The real server answers such a get with a "No items of type
            ' ... found" fault, so isError is true.
            Return New Item(Me, result, Children(result.DocumentElement, "Item"))
        End Function

        Private Function ApplyOne(db As XmlDocument, req As XmlElement, ByRef changed As Boolean) As List(Of XmlElement)
            Dim type = req.GetAttribute("type")
            Dim action = req.GetAttribute("action").ToLowerInvariant()
            Select Case action
                Case "get", "getitemrepeatconfig"
                    Return Query(db, req)
                Case "add"
                    changed = True
                    Return New List(Of XmlElement) From {Add(db, req, Nothing)}
                ' This stub edits without looking at locked_by_id. The real server refuses to edit
                ' an item that another user has locked.
                Case "edit"
                    changed = True
                    Return New List(Of XmlElement) From {Edit(db, ById(db, type, req.GetAttribute("id")), req)}
                Case "delete"
                    changed = True
                    Delete(db, ById(db, type, req.GetAttribute("id")))
                    Return New List(Of XmlElement)
                Case "version"
                    changed = True
                    Return New List(Of XmlElement) From {Version(db, ById(db, type, req.GetAttribute("id")))}
                Case "lock", "unlock"
                    Dim e = ById(db, type, req.GetAttribute("id"))
                    Dim holder = Prop(e, "locked_by_id")
                    If holder <> "" AndAlso holder <> UserId Then Throw New ServerException("The item " & KeyedName(e) & " is locked by another user")
                    SetProp(e, "locked_by_id", If(action = "lock", UserId, ""))
                    changed = True
                    Return New List(Of XmlElement) From {e}
            End Select
            Throw New ServerException("Unknown action " & action)
        End Function

        Private Function Query(db As XmlDocument, req As XmlElement) As List(Of XmlElement)
            Dim found = Items(db, req.GetAttribute("type")).ToList()
            Dim id = req.GetAttribute("id")
            If id <> "" Then found = found.Where(Function(e) e.GetAttribute("id") = id).ToList()
            Dim criteria = Children(req).Where(Function(p) p.Name <> "Relationships" AndAlso Children(p, "Item").Count = 0).ToList()
            ' Without an id or a generation or is_current criterion, only current versions count.
            If id = "" AndAlso Not criteria.Any(Function(p) p.Name = "generation" OrElse p.Name = "is_current") Then
                found = found.Where(Function(e) Prop(e, "is_current") <> "0").ToList()
            End If
            For Each c In criteria
                found = found.Where(Function(e) Matches(If(c.Name = "keyed_name", KeyedName(e), Prop(e, c.Name)), c.InnerText, c.GetAttribute("condition"))).ToList()
            Next
            Dim orderBy = req.GetAttribute("orderBy")
            If orderBy <> "" Then
                For Each key In orderBy.Split(","c).Reverse()
                    Dim k = key.Trim()
                    found = found.OrderBy(Function(e) Prop(e, k), Comparer(Of String).Create(AddressOf Compare)).ToList()
                Next
            End If
            Return found
        End Function

        Private Shared Function Matches(value As String, wanted As String, condition As String) As Boolean
            Select Case condition.ToLowerInvariant()
                Case "like"
                    Dim pattern = "^" & Regex.Escape(wanted).Replace("\*", ".*").Replace("%", ".*") & "$"
                    Return Regex.IsMatch(value, pattern, RegexOptions.IgnoreCase)
                Case "gt"
                    Return Compare(value, wanted) > 0
                Case Else
                    Return String.Equals(value, wanted, StringComparison.OrdinalIgnoreCase)
            End Select
        End Function

        ' Numbers compare as numbers, anything else as text.
        Private Shared Function Compare(a As String, b As String) As Integer
            Dim x, y As Double
            If Double.TryParse(a, NumberStyles.Float, CultureInfo.InvariantCulture, x) AndAlso Double.TryParse(b, NumberStyles.Float, CultureInfo.InvariantCulture, y) Then Return x.CompareTo(y)
            Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Only generation, major_rev, is_current, modified_on and, for an item_number, keyed_name
        ''' are filled in here. The real server also sets system properties such as created_on,
        ''' created_by_id and config_id on add.
        ''' </summary>
        Private Function Add(db As XmlDocument, req As XmlElement, sourceId As String) As XmlElement
            Dim e = db.CreateElement("Item")
            e.SetAttribute("type", req.GetAttribute("type"))
            e.SetAttribute("id", If(req.GetAttribute("id") <> "", req.GetAttribute("id"), Guid.NewGuid().ToString("N").ToUpperInvariant()))
            If sourceId IsNot Nothing Then
                SetProp(e, "source_id", sourceId)
            Else
                SetProp(e, "generation", "1")
                SetProp(e, "major_rev", "A")
                SetProp(e, "is_current", "1")
            End If
            db.DocumentElement.AppendChild(e)
            Edit(db, e, req)
            If Prop(e, "item_number") <> "" Then SetProp(e, "keyed_name", Prop(e, "item_number"))
            Return e
        End Function

        ' Sets the request's properties (a nested item is applied first and stands by its id) and
        ' applies its nested relationships with this item as their source.
        Private Function Edit(db As XmlDocument, e As XmlElement, req As XmlElement) As XmlElement
            For Each p In Children(req)
                If p.Name = "Relationships" Then
                    For Each r In Children(p, "Item")
                        If r.GetAttribute("action").ToLowerInvariant() = "add" Then
                            Add(db, r, e.GetAttribute("id"))
                        Else
                            Dim dummy As Boolean
                            ApplyOne(db, r, dummy)
                        End If
                    Next
                ElseIf p.Name <> "id" Then
                    Dim nested = Children(p, "Item").FirstOrDefault()
                    SetProp(e, p.Name, If(nested Is Nothing, p.InnerText, Reference(db, nested)))
                End If
            Next
            SetProp(e, "modified_on", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"))
            Return e
        End Function

        Private Function Reference(db As XmlDocument, nested As XmlElement) As String
            Dim action = nested.GetAttribute("action").ToLowerInvariant()
            If action = "add" Then Return Add(db, nested, Nothing).GetAttribute("id")
            If action = "edit" Then Return Edit(db, ById(db, nested.GetAttribute("type"), nested.GetAttribute("id")), nested).GetAttribute("id")
            If nested.GetAttribute("id") <> "" Then Return nested.GetAttribute("id")
            Dim first = Query(db, nested).FirstOrDefault()
            Return If(first Is Nothing, "", first.GetAttribute("id"))
        End Function

        Private Sub Delete(db As XmlDocument, e As XmlElement)
            For Each r In AllItems(db).Where(Function(x) Prop(x, "source_id") = e.GetAttribute("id")).ToList()
                r.ParentNode.RemoveChild(r)
            Next
            e.ParentNode.RemoveChild(e)
        End Sub

        ' A new generation: relationships copied, the old one no longer current, the lock moved.
        Private Function Version(db As XmlDocument, old As XmlElement) As XmlElement
            Dim e = DirectCast(old.CloneNode(True), XmlElement)
            Dim newId = Guid.NewGuid().ToString("N").ToUpperInvariant()
            e.SetAttribute("id", newId)
            SetProp(e, "generation", (CInt(Prop(old, "generation")) + 1).ToString())
            SetProp(e, "modified_on", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"))
            For Each p In {"is_released", "release_date"}
                SetProp(e, p, "")
            Next
            SetProp(old, "is_current", "0")
            SetProp(old, "locked_by_id", "")
            db.DocumentElement.AppendChild(e)
            For Each r In AllItems(db).Where(Function(x) Prop(x, "source_id") = old.GetAttribute("id")).ToList()
                Dim copy = DirectCast(r.CloneNode(True), XmlElement)
                copy.SetAttribute("id", Guid.NewGuid().ToString("N").ToUpperInvariant())
                SetProp(copy, "source_id", newId)
                db.DocumentElement.AppendChild(copy)
            Next
            Return e
        End Function

        ' ---- results ----

        ' An item as the request asks for it: the selected properties, a property naming another
        ' item expanded where the request gives it a select or a nested <Item>, then its
        ' relationships, repeated through repeatProp.
        Friend Function Render(e As XmlElement, req As XmlElement, result As XmlDocument, Optional root As XmlElement = Nothing) As XmlElement
            If root Is Nothing Then root = req
            Dim r = result.CreateElement("Item")
            r.SetAttribute("type", e.GetAttribute("type"))
            r.SetAttribute("id", e.GetAttribute("id"))
            Dim selects As New Dictionary(Of String, String)
            Dim sel = If(req Is Nothing, "*", req.GetAttribute("select"))
            For Each m As Match In Regex.Matches(sel, "([\w*]+)(?:\(([^)]*)\))?")
                selects(m.Groups(1).Value) = m.Groups(2).Value
            Next
            Dim db = e.OwnerDocument
            For Each p In Children(e)
                If Not (sel = "" OrElse selects.ContainsKey("*") OrElse selects.ContainsKey(p.Name)) Then Continue For
                Dim copy = result.CreateElement(p.Name)
                copy.InnerText = p.InnerText
                Dim template = If(req Is Nothing, Nothing, Children(req).FirstOrDefault(Function(c) c.Name = p.Name AndAlso Children(c, "Item").Count > 0))
                Dim target = If(p.InnerText = "", Nothing, AllItems(db).FirstOrDefault(Function(x) x.GetAttribute("id") = p.InnerText))
                If target IsNot Nothing Then
                    If template IsNot Nothing Then
                        copy.InnerText = ""
                        copy.AppendChild(Render(target, Children(template, "Item").First(), result))
                    ElseIf selects.ContainsKey(p.Name) AndAlso selects(p.Name) <> "" Then
                        Dim t = result.CreateElement("Item")
                        t.SetAttribute("select", selects(p.Name))
                        copy.InnerText = ""
                        copy.AppendChild(Render(target, t, result))
                    ElseIf req IsNot Nothing AndAlso req.GetAttribute("repeatProp") = p.Name Then
                        copy.InnerText = ""
                        copy.AppendChild(Render(target, root, result))
                    End If
                End If
                r.AppendChild(copy)
            Next
            Dim rels = If(req Is Nothing, Nothing, Children(req, "Relationships").FirstOrDefault())
            If rels IsNot Nothing Then
                Dim holder = result.CreateElement("Relationships")
                For Each t In Children(rels, "Item")
                    For Each rel In Items(db, t.GetAttribute("type")).Where(Function(x) Prop(x, "source_id") = e.GetAttribute("id"))
                        holder.AppendChild(Render(rel, t, result, root))
                    Next
                Next
                r.AppendChild(holder)
            End If
            Return r
        End Function

        ' ---- helpers over the XML ----

        Friend Shared Function Children(e As XmlElement, Optional name As String = Nothing) As List(Of XmlElement)
            Return e.ChildNodes.OfType(Of XmlElement)().Where(Function(c) name Is Nothing OrElse c.Name = name).ToList()
        End Function

        Friend Shared Function AllItems(db As XmlDocument) As IEnumerable(Of XmlElement)
            Return Children(db.DocumentElement, "Item")
        End Function

        ' Type names match without regard to case.
        Friend Shared Function Items(db As XmlDocument, type As String) As IEnumerable(Of XmlElement)
            Return AllItems(db).Where(Function(e) String.Equals(e.GetAttribute("type"), type, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function ById(db As XmlDocument, type As String, id As String) As XmlElement
            Dim e = Items(db, type).FirstOrDefault(Function(x) x.GetAttribute("id") = id)
            If e Is Nothing Then Throw New ServerException("No " & type & " with id " & id)
            Return e
        End Function

        Friend Shared Function Prop(e As XmlElement, name As String) As String
            Dim p = Children(e, name).FirstOrDefault()
            Return If(p Is Nothing, "", p.InnerText)
        End Function

        Friend Shared Sub SetProp(e As XmlElement, name As String, value As String)
            Dim p = Children(e, name).FirstOrDefault()
            If p Is Nothing Then
                p = e.OwnerDocument.CreateElement(name)
                e.AppendChild(p)
            End If
            p.InnerText = value
        End Sub

        Private Shared Function KeyedName(e As XmlElement) As String
            For Each p In {"keyed_name", "item_number", "filename"}
                If Prop(e, p) <> "" Then Return Prop(e, p)
            Next
            Return e.GetAttribute("id")
        End Function
    End Class

    Friend Class ServerException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
