' Contract for turning an object into an XmlDocument, optionally for a template, and loading it
' back from a whole document or a single element. A reduced form limits the output to the fields
' listed.
Imports System.Xml
Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' EditorBrowsable(Never) hides the interface from IntelliSense listings, and ComVisible(False)
''' keeps it out of COM.
''' </summary>
<ComVisible(False), EditorBrowsable(EditorBrowsableState.Never)> _
Public Interface IPSFSerialiseXml
    Function XmlData(Optional forTemplate As Boolean = False) As XmlDocument
    Sub Deserialise(ByVal xmlDoc As XmlDocument)
    Sub Deserialise(ByVal xmlDocElement As XmlElement)

    Function SimpleXmlData(fieldList As String()) As XmlDocument
End Interface
