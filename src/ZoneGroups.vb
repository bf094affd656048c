' Keeps zone group names keyed by numeric ID, together with a lower-case name index and the next
' free ID. Groups are loaded from one of two older XML files and written as a JSON array of
' ID/Name objects to the database setting "zonegroups". Enumeration yields the ID-to-name pairs.
Option Explicit On

Imports System.Xml

Class ZoneGroups
  Implements IEnumerable(Of KeyValuePair(Of Integer, String))
  Private ByID As New Dictionary(Of Integer, String)
  Private ByName As New Dictionary(Of String, Integer)
  Private NextZoneGroupID As Integer = 1
  ''' <summary>
  ''' Both dictionaries are filled together, so a repeated ID, or a name repeated in any letter
  ''' case, throws from Dictionary.Add; the next ID stays one above the highest ID added.
  ''' </summary>
  Private Sub Add_NoSave(id As Integer, name As String)
    ByID.Add(id, name)
    ByName.Add(name.ToLower, id)
    If id >= NextZoneGroupID Then NextZoneGroupID = id + 1
  End Sub
  Friend Function Serialize() As JhJson.Array
    Serialize = New JhJson.Array
    Dim o As JhJson.Object
    For Each kvp In ByID
      o = New JhJson.Object
      o.Add("ID", kvp.Key)
      o.Add("Name", kvp.Value)
      Serialize.Add(o)
    Next
  End Function
  Friend Sub SaveToDB()
    MyDatabase.UpdateSetting("zonegroups", Serialize())
  End Sub
  Friend Shared Function Load_RETRO() As ZoneGroups
    ' Without _zonegroups.xml in the zone folder, groups come from the ZoneGroups element of
    ' editrecs.config.xml instead.
    If Not My.Computer.FileSystem.FileExists(AppOptions.ZoneFilePath_RETRO & "\" & "_zonegroups.xml") Then Return Load_5_0()
    Dim RET As New ZoneGroups
    Dim Doc As New XmlDocument
    Dim cfg As XmlElement
    Try
      Doc.Load(AppOptions.ZoneFilePath_RETRO & "\" & "_zonegroups.xml")
      cfg = Doc("config")
    Catch
      Return RET
    End Try
    Dim tmp As XmlElement
    Dim id As Integer
    Dim name As String
    For Each tmp In GetChildElementsByName(cfg, "Group")
      id = GetAttrInt(tmp, "id", 0)
      name = tmp.InnerText
      ' Groups with a missing, zero or negative id, or with an empty name, are skipped.
      If id > 0 AndAlso name.Length > 0 Then
        RET.Add_NoSave(id, name)
      End If
    Next
    Return RET
  End Function
  Private Shared Function Load_5_0() As ZoneGroups
    Dim RET As New ZoneGroups
    Dim Doc As New XmlDocument
    Dim cfg As XmlElement
    Try
      Doc.Load(AppDataDir & "\editrecs.config.xml")
      cfg = Doc("config")
    Catch
      Return RET
    End Try
    Dim zonegrs As XmlElement = cfg("ZoneGroups")
    If zonegrs IsNot Nothing Then
      Dim tmp As XmlElement
      Dim id As Integer
      Dim name As String
      For Each tmp In GetChildElementsByName(zonegrs, "Group")
        id = GetAttrInt(tmp, "id", 0)
        name = tmp.InnerText
        If id > 0 AndAlso name.Length > 0 Then
          RET.Add_NoSave(id, name)
        End If
      Next
    End If
    Return RET
  End Function

  Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of Integer, String)) Implements IEnumerable(Of KeyValuePair(Of Integer, String)).GetEnumerator
    Return ByID.GetEnumerator()
  End Function

  Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
    Return ByID.GetEnumerator()
  End Function

End Class
