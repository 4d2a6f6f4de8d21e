' Stand-in for the IOM client library's Innovator and Item (see Server.vb). An Item holds AML:
' one item, the items of a result, or an error.
Namespace Aras.IOM

    Public Class Innovator
        Private ReadOnly conn As HttpServerConnection

        Friend Sub New(conn As HttpServerConnection)
            Me.conn = conn
        End Sub

        Public Function newItem(Optional type As String = Nothing, Optional action As String = Nothing) As Item
            Dim dom As New XmlDocument
            Dim e = dom.CreateElement("Item")
            dom.AppendChild(e)
            e.SetAttribute("isNew", "1")
            e.SetAttribute("isTemp", "1")
            If type IsNot Nothing Then e.SetAttribute("type", type)
            If action IsNot Nothing Then e.SetAttribute("action", action)
            Return New Item(conn, dom, New List(Of XmlElement) From {e})
        End Function

        Public Function getItemById(type As String, id As String) As Item
            Dim req = newItem(type, "get")
            req.setID(id)
            Dim result = req.apply()
            Return If(result.getItemCount() = 1, result, Nothing)
        End Function

        ' A CAD's keyed name is its item_number; Nothing where no current item has the name.
        Public Function getItemByKeyedName(type As String, name As String) As Item
            Dim req = newItem(type, "get")
            req.setProperty("keyed_name", name)
            Dim result = req.apply()
            Return If(result.getItemCount() > 0, result.getItemByIndex(0), Nothing)
        End Function
    End Class

    Public Class Item
        Friend ReadOnly conn As HttpServerConnection
        Private dom As XmlDocument
        Private nodes As List(Of XmlElement)
        Private errorString As String

        Friend Sub New(conn As HttpServerConnection, dom As XmlDocument, nodes As List(Of XmlElement))
            Me.conn = conn
            Me.dom = dom
            Me.nodes = nodes
        End Sub

        Friend Shared Function MakeError(conn As HttpServerConnection, message As String) As Item
            Return New Item(conn, New XmlDocument, New List(Of XmlElement)) With {.errorString = message}
        End Function

        ''' <summary>The item's own element (the first one of a result).</summary>
        Public ReadOnly Property node As XmlElement
            Get
                Return nodes.FirstOrDefault()
            End Get
        End Property

        Friend ReadOnly Property AllNodes As List(Of XmlElement)
            Get
                Return nodes
            End Get
        End Property

        Public Sub loadAML(aml As String)
            dom = New XmlDocument
            dom.LoadXml(aml)
            nodes = HttpServerConnection.Children(dom.DocumentElement, "Item")
            If dom.DocumentElement.Name = "Item" Then nodes = New List(Of XmlElement) From {dom.DocumentElement}
        End Sub

        Public Function apply() As Item
            Return conn.Apply(node)
        End Function

        Public Function isError() As Boolean
            Return errorString IsNot Nothing
        End Function

        Public Function getErrorString() As String
            Return errorString
        End Function

        Public Function getItemCount() As Integer
            Return If(isError(), -1, nodes.Count)
        End Function

        Public Function getItemByIndex(index As Integer) As Item
            Return New Item(conn, dom, New List(Of XmlElement) From {nodes(index)})
        End Function

        Public Function getItemsByXPath(xpath As String) As Item
            Return New Item(conn, dom, dom.SelectNodes(xpath).OfType(Of XmlElement)().ToList())
        End Function

        Public Sub setAttribute(name As String, value As String)
            node.SetAttribute(name, value)
        End Sub

        Public Sub removeAttribute(name As String)
            node.RemoveAttribute(name)
        End Sub

        Public Sub setAction(action As String)
            node.SetAttribute("action", action)
        End Sub

        Public Sub setID(id As String)
            node.SetAttribute("id", id)
        End Sub

        Public Function getID() As String
            Return node.GetAttribute("id")
        End Function

        Private Function PropertyElement(name As String, create As Boolean) As XmlElement
            Dim p = HttpServerConnection.Children(node, name).FirstOrDefault()
            If p Is Nothing AndAlso create Then
                p = dom.CreateElement(name)
                node.AppendChild(p)
            End If
            Return p
        End Function

        Public Sub setProperty(name As String, value As String)
            PropertyElement(name, True).InnerText = value
        End Sub

        Public Sub setPropertyCondition(name As String, condition As String)
            PropertyElement(name, True).SetAttribute("condition", condition)
        End Sub

        ''' <summary>The property's text, or the id of the item it holds; Nothing where absent.</summary>
        Public Function getProperty(name As String) As String
            Dim p = PropertyElement(name, False)
            If p Is Nothing Then Return Nothing
            Dim nested = HttpServerConnection.Children(p, "Item").FirstOrDefault()
            Return If(nested Is Nothing, p.InnerText, nested.GetAttribute("id"))
        End Function

        Public Function getPropertyItem(name As String) As Item
            Dim p = PropertyElement(name, False)
            If p Is Nothing Then Return Nothing
            Dim nested = HttpServerConnection.Children(p, "Item").FirstOrDefault()
            If nested Is Nothing Then
                If p.InnerText = "" Then Return Nothing
                nested = dom.CreateElement("Item")
                nested.SetAttribute("id", p.InnerText)
            End If
            Return New Item(conn, dom, New List(Of XmlElement) From {nested})
        End Function

        ''' <summary>0 not locked, 1 locked by the logged-in user, 2 locked by another.</summary>
        Public Function getLockStatus() As Integer
            Dim holder = getProperty("locked_by_id")
            If String.IsNullOrEmpty(holder) Then Return 0
            Return If(holder = conn.UserId, 1, 2)
        End Function

        Public Function fetchLockStatus() As Integer
            Dim fresh = New Innovator(conn).getItemById(node.GetAttribute("type"), getID())
            Return fresh.getLockStatus()
        End Function

        Public Function lockItem() As Item
            Return LockAction("lock")
        End Function

        Public Function unlockItem() As Item
            Return LockAction("unlock")
        End Function

        Private Function LockAction(action As String) As Item
            Dim req = New Innovator(conn).newItem(node.GetAttribute("type"), action)
            req.setID(getID())
            Return req.apply()
        End Function

        Public Sub addRelationship(relationship As Item)
            Dim holder = PropertyElement("Relationships", True)
            Dim imported = DirectCast(dom.ImportNode(relationship.node, True), XmlElement)
            holder.AppendChild(imported)
            ' The relationship lives on in this item: later changes to it are part of this one.
            relationship.dom = dom
            relationship.nodes = New List(Of XmlElement) From {imported}
        End Sub

        Public Sub setRelatedItem(related As Item)
            Dim p = PropertyElement("related_id", True)
            p.RemoveAll()
            p.AppendChild(dom.ImportNode(related.node, True))
        End Sub

        Public Function getRelatedItem() As Item
            Dim p = PropertyElement("related_id", False)
            Dim nested = If(p Is Nothing, Nothing, HttpServerConnection.Children(p, "Item").FirstOrDefault())
            Return If(nested Is Nothing, Nothing, New Item(conn, dom, New List(Of XmlElement) From {nested}))
        End Function

        ''' <summary>Reads the item's relationships of the type from the server into it, each
        ''' with its related item.</summary>
        Public Sub fetchRelationships(type As String)
            Dim req As New XmlDocument
            req.LoadXml("<Item action='get'><Relationships><Item select='*'><related_id><Item select='*'/></related_id></Item></Relationships></Item>")
            req.DocumentElement.SetAttribute("type", node.GetAttribute("type"))
            req.DocumentElement.SetAttribute("id", getID())
            DirectCast(req.DocumentElement.FirstChild.FirstChild, XmlElement).SetAttribute("type", type)
            Dim rels = conn.Apply(req.DocumentElement).node.Item("Relationships")
            Dim holder = PropertyElement("Relationships", True)
            For Each r In HttpServerConnection.Children(rels, "Item")
                holder.AppendChild(dom.ImportNode(r, True))
            Next
        End Sub

        Public Function getRelationships(type As String) As Item
            Dim holder = PropertyElement("Relationships", False)
            Dim found As New List(Of XmlElement)
            If holder IsNot Nothing Then found = HttpServerConnection.Children(holder, "Item").Where(Function(r) String.Equals(r.GetAttribute("type"), type, StringComparison.OrdinalIgnoreCase)).ToList()
            Return New Item(conn, dom, found)
        End Function

        ''' <summary>Attaches a local file to a File item, for the CheckinManager.</summary>
        Public Sub attachPhysicalFile(filePath As String)
            ' The method here only writes the path and name into the actual_filename and filename
            ' properties. The real IOM attachPhysicalFile also uploads the file to the vault when
            ' the item is applied.
            setProperty("actual_filename", filePath)
            If getProperty("filename") Is Nothing Then setProperty("filename", Path.GetFileName(filePath))
        End Sub
    End Class

End Namespace
