Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common
Imports RnD.Common.Interfaces
Imports Newtonsoft.Json.Linq
Imports System.Reflection

Namespace Global.RnDSuiteBackend.JsonConverters
''' <summary>
''' Bug 5720
''' </summary>
Public Class BaseDTOConverter
    Inherits JsonCreationConverter(Of IBaseDTO)

    Protected Overrides Function Create(ByVal aObjectType As Type, ByVal aJObject As JObject) As IBaseDTO
        'created because serializer deserializes lists as IEnumerable into IList 
        'but type of object which we have is seriliazed into interface type but we have declared property as type of implementing Class
        'BaseDTO is custom name and name of interface for that class
        Dim typeNameField = Utils.GetPropertyName(Of IBaseDTO, String)(Function(x) x.TypeName)

        If FieldExists(typeNameField, aJObject) Then
            Dim clsName As String = aJObject(typeNameField).ToString
            ' The search covers only the assembly containing SampleHeaderDTO and compares simple
            ' names, so the first type with that name wins.
            Dim type As Type = (From t In Assembly.GetAssembly(GetType(SampleHeaderDTO)).GetTypes Where t.Name = clsName).FirstOrDefault
            ' When no type matched, type is Nothing and IsAssignableFrom returns False.
            If GetType(IBaseDTO).IsAssignableFrom(type) Then
                Return DirectCast(Activator.CreateInstance(type), IBaseDTO)
            End If
        End If

        ' Reached when TypeName is absent or names no IBaseDTO type.
        Return Nothing
    End Function

    Private Shared Function FieldExists(aFieldName As String, aJObject As JObject) As Boolean
        Return Not aJObject(aFieldName) Is Nothing
    End Function
End Class
End Namespace
