' Gives classes one JsonMap method that a subclass implements to map its members, plus helpers
' that build JSON arrays. Serialize creates an empty JhJson.Object, hands JsonMap a Mapper holding
' that object with DeSerialize set to False, and returns the object. The extension functions turn
' sequences into a JhJson.Array: through a caller's transform, by upcasting existing values, by
' wrapping strings or integers, or by calling ToString on each item.
#Region "JhJson revised 2018-09-04"
Imports System.Runtime.CompilerServices
Imports System.Reflection

''' <summary>
''' Provides a simple, readable way to handle JSON
''' as specified by http://www.json.org/.
''' </summary>
<Obfuscation(Exclude:=True)>
Public MustInherit Class JhJsonMappable
    Public MustOverride Sub JsonMap(map As JhJson.Mapper)
    Protected Sub New()
    End Sub
    Public Function Serialize() As JhJson.Object
        Dim o As New JhJson.Object()
        ' The Mapper holds the same object that is returned, so whatever JsonMap does to map.obj
        ' is what the caller receives.
        JsonMap(New JhJson.Mapper() With {.DeSerialize = False, .obj = o})
        Return o
    End Function
End Class
''' <summary>
''' Provides extension methods for serialization.
''' </summary>
Friend Module JhJsonExtensionMethods
    <Extension()>
    Public Function ToJhJsonArray(Of T)(data As IEnumerable(Of T), transform As Func(Of T, JhJson.BaseValue)) As JhJson.Array
        Return New JhJson.Array(From itm In data Select transform(itm))
    End Function
    <Extension()>
    Public Function ToJhJsonArray(Of T As JhJson.BaseValue)(data As IEnumerable(Of T)) As JhJson.Array
        Return New JhJson.Array(From itm In data Select CType(itm, JhJson.BaseValue))
    End Function
    <Extension()>
    Public Function ToJhJsonArray(data As IEnumerable(Of String)) As JhJson.Array
        Return New JhJson.Array(From itm In data Select CType(New JhJson.String(itm), JhJson.BaseValue))
    End Function
    <Extension()>
    Public Function ToJhJsonArray(data As IEnumerable(Of Integer)) As JhJson.Array
        Return New JhJson.Array(From itm In data Select CType(New JhJson.Integer(itm), JhJson.BaseValue))
    End Function

    <Extension()>
    Public Function ToJhJsonStringArray(data As IEnumerable) As JhJson.Array
        Dim ary As New JhJson.Array
        For Each o As Object In data
            ' Works on a non-generic sequence, so any element type is accepted; a Nothing element
            ' makes o.ToString() throw NullReferenceException.
            ary.Add(New JhJson.String(o.ToString()))
        Next
        Return ary
    End Function
End Module
#End Region
