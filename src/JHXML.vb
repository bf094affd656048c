Imports System.Xml

''' <summary>
''' Attribute and child-element helpers for the XML readers. Every getter takes an element that may
''' be Nothing and then gives the default.
''' </summary>
Friend Module JHXML

    ''' <summary>
    ''' A present but empty attribute gives empty text, not the default; only an absent attribute or
    ''' a Nothing element gives defaultValue.
    ''' </summary>
    Friend Function GetAttrStr(elem As XmlElement, name As String, defaultValue As String) As String
        If elem Is Nothing OrElse Not elem.HasAttribute(name) Then Return defaultValue
        Return elem.GetAttribute(name)
    End Function

    ''' <summary>
    ''' Reads "true" / "false" in any case, and "1" / "0".
    ''' </summary>
    Friend Function GetAttrBool(elem As XmlElement, name As String, Optional defaultValue As Boolean = False) As Boolean
        ' Nothing here stands for absence, so a missing attribute returns defaultValue before any
        ' parsing is tried.
        Dim s = GetAttrStr(elem, name, Nothing)
        Dim res As Boolean
        If s Is Nothing Then Return defaultValue
        ' Boolean.TryParse accepts True or False in any letter case, with surrounding white space;
        ' "1" and "0" must match exactly, and text such as "yes" gives the default.
        If Boolean.TryParse(s, res) Then Return res
        If s = "1" Then Return True
        If s = "0" Then Return False
        Return defaultValue
    End Function

    Friend Function GetAttrInt(elem As XmlElement, name As String, Optional defaultValue As Integer = 0) As Integer
        Dim res As Integer
        ' TryParse fails on Nothing, so a missing attribute gives the default;
        ' NumberStyles.Integer allows a sign and surrounding white space, while "1.5" or a value
        ' outside the Integer range also gives the default.
        If Integer.TryParse(GetAttrStr(elem, name, Nothing), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, res) Then Return res
        Return defaultValue
    End Function

    Friend Function GetAttrDateTime(elem As XmlElement, name As String, defaultValue As Date) As Date
        Dim res As Date
        If Date.TryParse(GetAttrStr(elem, name, Nothing), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, res) Then Return res
        Return defaultValue
    End Function

    ''' <summary>
    ''' The direct child elements with this name, in document order.
    ''' </summary>
    Friend Function GetChildElementsByName(elem As XmlElement, name As String) As IEnumerable(Of XmlElement)
        If elem Is Nothing Then Return New XmlElement() {}
        ' Only direct children count, and the name comparison is exact and includes any prefix;
        ' ToList takes a snapshot, so later changes to elem leave the result unchanged.
        Return elem.ChildNodes.OfType(Of XmlElement).Where(Function(e) e.Name = name).ToList()
    End Function

    Friend Function HasChildElement(elem As XmlElement, name As String) As Boolean
        Return GetChildElementsByName(elem, name).Any()
    End Function

    Friend Function CreateChildElement(elem As XmlElement, name As String) As XmlElement
        ' Unlike the getters, this needs a non-Nothing elem; the new element is created in elem's
        ' own document and appended as its last child.
        Return CType(elem.AppendChild(elem.OwnerDocument.CreateElement(name)), XmlElement)
    End Function

    Friend Sub SetAttrBool(elem As XmlElement, name As String, value As Boolean)
        ' Writes the lowercase form that GetAttrBool reads back.
        elem.SetAttribute(name, If(value, "true", "false"))
    End Sub

    Friend Sub SetAttrInt(elem As XmlElement, name As String, value As Integer)
        elem.SetAttribute(name, value.ToString(Globalization.CultureInfo.InvariantCulture))
    End Sub
End Module
