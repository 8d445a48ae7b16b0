' Builds a lightweight element tree from an XmlReader, keeping only element names, attributes and
' nesting; text and other node kinds are skipped. ParseXml returns an unnamed synthetic root whose
' children are the top-level elements. The Children and Attributes fields may stay Nothing:
' ChildNodes and AttributeMap create them on first access, while the read-side members check for
' Nothing. The GetAttributeValue overloads parse the stored strings with the invariant culture and
' return the caller's default when a value is missing or cannot be parsed. Option Strict Off
' permits the implicit Object-to-XmlTreeNode conversion in FindChildren's loop.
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
    ''' Reports False without allocating a list when Children is Nothing.
    ''' </summary>
    Friend ReadOnly Property HasChildren As Boolean
        Get
            If (Children IsNot Nothing) Then
                Return (Children.Count > 0)
            End If

            Return False
        End Get
    End Property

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

            ' TryCast yields Nothing if the entry is not an XmlTreeNode.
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

    Friend Shared Function ParseXml(ByVal reader As XmlReader) As XmlTreeNode
        ' openNodes acts as a stack of elements still open, with the synthetic root at index 0.
        Dim openNodes As ArrayList = New ArrayList()
        openNodes.Add(New XmlTreeNode())
        Dim isEmptyElement As Boolean
        Dim node As XmlTreeNode
        Dim parent As XmlTreeNode
        While reader.Read()
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    ' IsEmptyElement must be read now, because after MoveToFirstAttribute the
                    ' reader sits on an attribute and no longer reports it.
                    isEmptyElement = reader.IsEmptyElement
                    node = New XmlTreeNode
                    node.ElementName = reader.Name
                    ' Get the attributes if any...
                    If (reader.HasAttributes) Then
                        reader.MoveToFirstAttribute()

                        ' The first attribute.
                        node.AttributeMap.Add(reader.LocalName, reader.Value)
                        ' Other attributes...
                        While reader.MoveToNextAttribute()
                            ' Keys are LocalName, so prefixes are dropped. Hashtable.Add throws
                            ' ArgumentException when two attributes share a local name.
                            node.AttributeMap.Add(reader.LocalName, reader.Value)
                        End While
                    End If

                    ' The current node is the last node on which we read.
                    parent = TryCast(openNodes(openNodes.Count - 1), XmlTreeNode)
                    parent.ChildNodes.Add(node)
                    ' Self-closing elements produce no EndElement, so pushing them would leave the
                    ' stack unbalanced.
                    If (Not isEmptyElement) Then
                        openNodes.Add(node)
                    End If
                Case XmlNodeType.EndElement
                    ' Pops the innermost open element, so later siblings attach to its parent.
                    openNodes.RemoveAt(openNodes.Count - 1)
            End Select

        End While

        ' The root's ElementName is Nothing; real content is in its children.
        Return TryCast(openNodes(0), XmlTreeNode)
    End Function

    Friend Function FindChildren(name As String) As ArrayList

        Dim matches As ArrayList = New ArrayList()
        If (Children Is Nothing) Then
            Return matches
        End If

        Dim child As XmlTreeNode

        For Each child In Children
            ' Matches only direct children, using exact, case-sensitive comparison.
            If (child.ElementName = name) Then
                matches.Add(child)
            End If
        Next child

        Return matches

    End Function

    Friend Function GetAttributeValue(name As String, defaultValue As Integer) As Integer
        Dim value As Integer = defaultValue

        Try
            If (Attributes IsNot Nothing) Then
                Dim text As Object

                text = Attributes(name)
                If (text IsNot Nothing) Then
                    ' Uses the default integer style, which allows a sign and surrounding
                    ' whitespace. Overflow or bad format falls to the Catch, which keeps
                    ' defaultValue.
                    value = Integer.Parse(DirectCast(text, String), CultureInfo.InvariantCulture.NumberFormat)
                End If
            End If
        Catch
        End Try

        Return value
    End Function

    Friend Function GetAttributeValue(name As String, defaultValue As Long) As Long
        Dim value As Long = defaultValue

        Try
            If (Attributes IsNot Nothing) Then
                Dim text As Object

                text = Attributes(name)
                If (text IsNot Nothing) Then
                    value = Long.Parse(DirectCast(text, String), NumberStyles.Integer, CultureInfo.InvariantCulture.NumberFormat)
                End If
            End If
        Catch
        End Try

        Return value
    End Function

    Friend Function GetAttributeValue(name As String, defaultValue As Single) As Single
        Dim value As Single = defaultValue

        Try
            If (Attributes IsNot Nothing) Then
                Dim text As Object

                text = Attributes(name)
                If (text IsNot Nothing) Then
                    ' The invariant culture means "1.5" parses as 1.5 whatever the device's
                    ' culture is.
                    value = Single.Parse(DirectCast(text, String), CultureInfo.InvariantCulture.NumberFormat)
                End If
            End If
        Catch
        End Try

        Return value
    End Function

    Friend Function GetAttributeValue(name As String, defaultValue As DateTime) As DateTime
        Dim value As DateTime = defaultValue

        Try
            If (Attributes IsNot Nothing) Then
                Dim text As Object
                text = Attributes(name)

                If (text IsNot Nothing) Then
                    ' The value is stored as ticks, so "0" gives DateTime.MinValue. Ticks out of
                    ' range throw, and the default is returned instead.
                    Dim ticks As Long = Long.Parse(DirectCast(text, String), NumberStyles.Integer, CultureInfo.InvariantCulture.NumberFormat)
                    value = New DateTime(ticks)
                End If
            End If
        Catch
        End Try

        Return value
    End Function

    Friend Function GetAttributeValue(name As String, defaultValue As Boolean) As Boolean
        Dim value As Boolean = defaultValue

        Try
            If (Attributes IsNot Nothing) Then
                Dim text As Object

                text = Attributes(name)
                If (text IsNot Nothing) Then
                    ' Accepts "true" and "false" in any case; "1" fails and returns defaultValue.
                    value = Boolean.Parse(DirectCast(text, String))
                End If
            End If
        Catch
        End Try

        Return value
    End Function

    Friend Function GetAttributeValue(name As String, defaultValue As String) As String
        Dim value As String = defaultValue

        Try
            If (Attributes IsNot Nothing) Then
                Dim text As Object

                text = Attributes(name)
                If (text IsNot Nothing) Then
                    ' ParseXml stores only strings, so this cast holds for trees it builds.
                    value = DirectCast(text, String)
                End If
            End If
        Catch
        End Try

        Return value
    End Function
#End Region

End Class
#End Region

End Namespace
#End Region
