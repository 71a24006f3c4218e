Imports System.Xml

''' <summary>
''' Login handler contract per sp: request values come in vHashtable and extra info goes back
''' through strExtrInfo.
''' </summary>
Public Interface ISpHandler

#Region "methods"
  'm_vXmlElement is about sp, sp validation is caller responsability
  'vXmlElementConfig is about this application
  Sub Init(ByVal vXmlElement As XmlElement,
    ByVal vXmlElementConfigApp As XmlElement)
  Sub Term()

  Function Login1(
    ByVal strSp As String,
    ByVal vHashtable As Hashtable,
    ByRef strExtrInfo As String) As String

  'bad creds leaves strLid empty
  Sub Login2(
    ByVal strSp As String,
    ByVal vHashtable As Hashtable,
    ByRef strLid As String,
    ByVal vXmlElementExtra As XmlElement,
    ByRef strExtrInfo As String)

  Sub Logout(
    ByVal strSp As String,
    ByVal vHashtable As Hashtable)

#End Region

End Interface
