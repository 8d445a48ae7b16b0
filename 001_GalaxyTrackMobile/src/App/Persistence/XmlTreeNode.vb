Option Strict Off
#Region "Imports status"
Imports System.Collections.ArrayList
Imports System.Collections
Imports System.Xml
Imports System.Globalization
#End Region


#Region "Utilities namespace"
Namespace App.Persistence

#Region "XmlNode Class"
''' <summary>
''' Lightweight tree built from an XmlReader. Children and Attributes start as Nothing and are
''' created on first use through ChildNodes and AttributeMap, so code reading the raw fields must
''' allow for Nothing.
''' </summary>
Friend NotInheritable Class XmlTreeNode

#Region "XmlNode Class Members"

#Region "Public Members"
    Friend ElementName As String
    Friend Children As ArrayList
    Friend Attributes As Hashtable

#End Region

#End Region

    Friend Sub New()
    End Sub

#Region "Public Properties"

    ''' <summary>
    ''' Tests the raw field, so calling it never allocates a list on a leaf node.
    ''' </summary>
    Friend ReadOnly Property HasChildren As Boolean
        Get
            If (Children IsNot Nothing) Then
                Return (Children.Count > 0)
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Creates an empty list on first access, so reading ChildNodes on a leaf allocates one; use
    ''' HasChildren to test without allocating.
    ''' </summary>
    Friend ReadOnly Property ChildNodes As ArrayList
        Get
            If (Children Is Nothing) Then
                Children = New ArrayList()
            End If

            Return Children
        End Get
    End Property

    Friend ReadOnly Property FirstChild As XmlTreeNode
        Get
            If (Children Is Nothing OrElse Children.Count < 1) Then
                Return Nothing
            End If

            Return TryCast(Children(0), XmlTreeNode)
        End Get
    End Property

    Friend ReadOnly Property LastChild As XmlTreeNode
        Get
            If (Children Is Nothing OrElse Children.Count < 1) Then
                Return Nothing
            End If

            Return TryCast(Children(Children.Count - 1), XmlTreeNode)
        End Get
    End Property

    ''' <summary>
    ''' Creates the table on first access, like ChildNodes.
    ''' </summary>
    Friend ReadOnly Property AttributeMap As Hashtable
        Get
            If (Attributes Is Nothing) Then
                Attributes = New Hashtable()
            End If

            Return Attributes
        End Get
    End Property

#End Region

#Region "Public Methods"

    Public Overrides Function ToString() As String
        Return ElementName
    End Function

    ''' <summary>
    ''' Builds the tree using a stack of open elements. The returned node is a synthetic root with
    ''' no ElementName, and the document element is its first child; for example,
    ''' &lt;a&gt;&lt;b/&gt;&lt;/a&gt; gives root, then a, then b. Only Element and EndElement nodes
    ''' are handled, so text, CDATA and comments are dropped.
    ''' </summary>
    Friend Shared Function ParseXml(ByVal reader As XmlReader) As XmlTreeNode
        Dim e As ArrayList = New ArrayList()
        Dim k As Integer = e.Add(New XmlTreeNode())
        Dim g As Boolean
        Dim h As XmlTreeNode
        Dim i As XmlTreeNode
        Dim j As Integer
        While reader.Read()
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    ' Read before moving onto the attributes, because once the reader sits on an
                    ' attribute it no longer reports the element's state.
                    g = reader.IsEmptyElement
                    h = New XmlTreeNode
                    h.ElementName = reader.Name
                    ' Get the attributes if any...
                    If (reader.HasAttributes) Then
                        ' Attributes are keyed by local name, so prefixes are lost, and two
                        ' attributes with the same local name make Hashtable.Add throw.
                        Dim q As Boolean = reader.MoveToFirstAttribute()

                        ' The first attribute.
                        h.AttributeMap.Add(reader.LocalName, reader.Value)
                        ' Other attributes...
                        While reader.MoveToNextAttribute()
                            h.AttributeMap.Add(reader.LocalName, reader.Value)
                        End While
                    End If

                    ' The current node is the last node on which we read.
                    i = TryCast(e(e.Count - 1), XmlTreeNode)
                    ' The new node is always attached to the innermost open element, which is the
                    ' top of the stack.
                    j = i.ChildNodes.Add(h)
                    ' An empty element such as <b/> produces no EndElement, so it must not be
                    ' pushed; pushing it would make the next EndElement pop the wrong node.
                    If (Not g) Then
                        j = e.Add(h)
                    End If
                Case XmlNodeType.EndElement
                    ' Pops the element that has just closed. The synthetic root at index 0 is
                    ' never matched by an EndElement.
                    e.RemoveAt(e.Count - 1)
            End Select

        End While

        ' Index 0 is the synthetic root, which stays at the bottom of the stack.
        Return TryCast(e(0), XmlTreeNode)
    End Function

    ''' <summary>
    ''' Searches direct children only and uses an exact, case-sensitive name match. Always returns a
    ''' new list, which is empty when nothing matches.
    ''' </summary>
    Friend Function FindChildren(name As String) As ArrayList

        Dim e As ArrayList = New ArrayList()
        If (Children Is Nothing) Then
            Return e
        End If

        Dim g As XmlTreeNode

        For Each g In Children
            If (g.ElementName = name) Then
                Dim k As Integer = e.Add(g)
            End If
        Next g

        Return e

    End Function

    ''' <summary>
    ''' A missing map, a missing attribute or unparsable text all return defaultValue, because parse
    ''' errors are swallowed. Numbers use the invariant culture, so the result does not depend on
    ''' the device locale.
    ''' </summary>
    Friend Function GetAttributeValue(name As String, defaultValue As Integer) As Integer
        Dim e As Integer = defaultValue

        Try
            If (Attributes IsNot Nothing) Then
                Dim g As Object

                g = Attributes(name)
                If (g IsNot Nothing) Then
                    e = Integer.Parse(DirectCast(g, String), CultureInfo.InvariantCulture.NumberFormat)
                End If
            End If
        Catch
        End Try

        Return e
    End Function

    Friend Function GetAttributeValue(name As String, defaultValue As Long) As Long
        Dim e As Long = defaultValue

        Try
            If (Attributes IsNot Nothing) Then
                Dim g As Object

                g = Attributes(name)
                If (g IsNot Nothing) Then
                    e = Long.Parse(DirectCast(g, String), NumberStyles.Integer, CultureInfo.InvariantCulture.NumberFormat)
                End If
            End If
        Catch
        End Try

        Return e
    End Function

    Friend Function GetAttributeValue(name As String, defaultValue As Single) As Single
        Dim e As Single = defaultValue

        Try
            If (Attributes IsNot Nothing) Then
                Dim g As Object

                g = Attributes(name)
                If (g IsNot Nothing) Then
                    ' The decimal separator must be '.'; "1.5" gives 1.5 on every locale.
                    e = Single.Parse(DirectCast(g, String), CultureInfo.InvariantCulture.NumberFormat)
                End If
            End If
        Catch
        End Try

        Return e
    End Function

    ''' <summary>
    ''' The attribute holds a tick count, not date text; "0" gives DateTime.MinValue. A tick count
    ''' outside the DateTime range throws inside the Try, so the default is returned.
    ''' </summary>
    Friend Function GetAttributeValue(name As String, defaultValue As DateTime) As DateTime
        Dim e As DateTime = defaultValue

        Try
            If (Attributes IsNot Nothing) Then
                Dim g As Object
                g = Attributes(name)

                If (g IsNot Nothing) Then
                    Dim h As Long = Long.Parse(DirectCast(g, String), NumberStyles.Integer, CultureInfo.InvariantCulture.NumberFormat)
                    e = New DateTime(h)
                End If
            End If
        Catch
        End Try

        Return e
    End Function

    Friend Function GetAttributeValue(name As String, defaultValue As Boolean) As Boolean
        Dim e As Boolean = defaultValue

        Try
            If (Attributes IsNot Nothing) Then
                Dim g As Object

                g = Attributes(name)
                If (g IsNot Nothing) Then
                    ' Accepts "True" or "False" in any letter case; values such as "1" or "yes"
                    ' fall back to the default.
                    e = Boolean.Parse(DirectCast(g, String))
                End If
            End If
        Catch
        End Try

        Return e
    End Function

    ''' <summary>
    ''' The stored text is returned unchanged, so an attribute that is present but empty gives ""
    ''' rather than defaultValue.
    ''' </summary>
    Friend Function GetAttributeValue(name As String, defaultValue As String) As String
        Dim e As String = defaultValue

        Try
            If (Attributes IsNot Nothing) Then
                Dim g As Object

                g = Attributes(name)
                If (g IsNot Nothing) Then
                    e = DirectCast(g, String)
                End If
            End If
        Catch
        End Try

        Return e
    End Function
#End Region

End Class
#End Region

End Namespace
#End Region
