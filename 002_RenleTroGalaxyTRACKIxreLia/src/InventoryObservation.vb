' Holds one inventory scan as a plain record for XML serialization, with element order fixed by
' the Order values.
Imports System.Xml.Serialization

<Serializable()> <CLSCompliant(False)> Public Class InventoryObservation
    <XmlElement(Order:=0)> Public InventoryId As String
    <XmlElement(Order:=1)> Public SerialNumber As String
    <XmlElement(Order:=2)> Public Location As String
    <XmlElement(Order:=3)> Public Quantity As Integer
    <XmlElement(Order:=4)> Public ModelNumber As String
    <XmlElement(Order:=5)> Public ScanTimestamp As Date
    ''' <summary>
    ''' Kept out of XML; -1 is the value when no key is assigned.
    ''' </summary>
    <XmlIgnore()> Public Identkey As Integer = -1

    Public Sub New()
    End Sub

    Public Sub New(ByVal InventoryId As String, ByVal SerialNumber As String, ByVal Location As String, ByVal ScanTimestamp As Date, ByVal Quantity As Integer)
        Me.InventoryId = InventoryId
        Me.SerialNumber = SerialNumber
        Me.Location = Location
        Me.ScanTimestamp = ScanTimestamp
        Me.Quantity = Quantity
        ModelNumber = Nothing
    End Sub

    ''' <summary>
    ''' Joins the fields with semicolons in a different order than the XML, with ModelNumber third
    ''' and Location fifth.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0}; {1}; {2}; {3}; {4}; {5}", InventoryId, SerialNumber, ModelNumber, Quantity.ToString(), Location, ScanTimestamp.ToString())
    End Function
End Class
