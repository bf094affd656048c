' Identifies a plugin by its type, DLL file and class name, and maps plugin types to the JSON
' names they use. PlugInsSettings holds the list of plugin instance configurations and a flag for
' whether plugins come first. It saves that data as JSON in the 'plugins' database setting, or
' reads it from an older XML config document.
Imports JhJson

Friend Structure PlugInClassID

    ''' <summary>
    ''' The type of plugin
    ''' </summary>
    Friend PIType As PlugInType
    Friend DLLFile As String
    Friend ClassName As String

    Public Shared Operator =(id1 As PlugInClassID, id2 As PlugInClassID) As Boolean
        ' DLLFile is compared ignoring case, while ClassName uses VB's ordinary string equality.
        Return id1.PIType = id2.PIType AndAlso String.Equals(id1.DLLFile, id2.DLLFile, StringComparison.InvariantCultureIgnoreCase) AndAlso id1.ClassName = id2.ClassName
    End Operator

    Public Shared Operator <>(id1 As PlugInClassID, id2 As PlugInClassID) As Boolean
        Return Not id1 = id2
    End Operator

End Structure

Friend Module ModPlugIns
    Friend PlugInTypeMap As New JhJson.EnumMap(Of PlugInType) From {{PlugInType.GetHost, "GetHost"}, {PlugInType.GetAnswer, "GetAnswer"}, {PlugInType.Skip, "Skip"}, {PlugInType.Ignore, "Ignore"}, {PlugInType.CloneAnswer, "CloneAnswer"}, {PlugInType.Base, "Base"}}
End Module

Friend Class PlugInsSettings
    Inherits JhJsonMappable

    Friend PlugIns As New List(Of PlugInConfig)
    Friend PlugInsFirst As Boolean = True

    Public Overrides Sub JsonMap(m As JhJson.Mapper)
        m.Map("First", PlugInsFirst, Function(v) False, Function() True)
        ' The JSON keys are "First" and "Instances".
        m.Map("Instances", PlugIns)
    End Sub

    Friend Sub SaveToDB()
        MyDatabase.UpdateSetting("plugins", JhJson.Serialize(Of PlugInsSettings)(Me))
    End Sub

    Friend Function LoadFromXML(doc As Xml.XmlDocument) As Boolean
        Dim elem As Xml.XmlElement
        Try
            ' A failed lookup and a missing "config" root element both make the method return
            ' False.
            elem = doc("config")
        Catch
            Return False
        End Try
        If elem Is Nothing Then Return False
        Dim fileVer As Version = New Version(JHXML.GetAttrStr(elem, "Version", "1.0.0.0"))

        LoadFromXML(elem, fileVer)

        Return True
    End Function

    Friend Sub LoadFromXML(elem As Xml.XmlElement, fileVer As Version)
        PlugInsFirst = JHXML.GetAttrBool(elem, "First", PlugInsFirst)

        For Each c In JHXML.GetChildElementsByName(elem, If(fileVer < New Version(5, 2), "PlugIn", "Instance"))
            Dim tempPI As New PlugInConfig
            tempPI.LoadFromXML(c, fileVer)
            PlugIns.Add(tempPI)
        Next
    End Sub

End Class
