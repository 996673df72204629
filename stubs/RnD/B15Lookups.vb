' Stand-in for the LIMS business layer's utility look-ups: custom functions by type, units, BOM usages, object types, name and SQL query validation, the PED job check and the spreadsheet PDF export.
Imports System.IO
Imports System.Text
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.MetaData
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.Common.Enums
    Public Enum CustomFunctionType
        Generic
        MethodCell
    End Enum
End Namespace

Namespace RnD.BusinessLayer.Interfaces.MetaData
    Public Class CustomValuePair
        Public Property Name As String
        Public Property Value As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class CustomFunctionDTO : Inherits BaseDTO
        Public Property Id As String
        Public Property Description As String
    End Class

    Public Class ValidatedObjectDTO : Inherits BaseDTO
        Public Property IsSameDescription As Boolean
        Public Property IsSameShortDescription As Boolean
    End Class

    Public Class PEDJobRun
        Public Property Id As Decimal?
        Public Property RunDate As Date
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Interspec.Model
    Partial Public Class UnitDTO
        Public Property IsTimeOrCountBased As Boolean
    End Class

    Public Class SpecificationUnits : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Specification As Decimal?
        Public Property Location As Decimal?
        Public Property Units As New List(Of String)
    End Class

    Public Class BomUsageDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class
End Namespace

Namespace RnD.Common.Utilities
    Public Class ReflectionHelper
        Public Shared Function GetObjectTypeMapping() As Dictionary(Of Integer, CustomValuePair)
            Return [Enum].GetValues(GetType(ObjectType)).Cast(Of ObjectType)().ToDictionary(Function(t) CInt(t), Function(t) New CustomValuePair With {.Name = t.ToString(), .Value = t.ToString() & "FullDTO"})
        End Function
    End Class

    Public Class SpreadSheetPdfExportSettings
        Public Property Title As String
        Public Property Rows As New List(Of List(Of String))
    End Class

    Public Class SpreadSheetUtils
        ' A one-page PDF with the title and the rows as tab-separated text lines.
        Public Shared Function ExportToPdf(aSettings As SpreadSheetPdfExportSettings) As MemoryStream
            Dim lLines = {aSettings.Title}.Concat(aSettings.Rows.Select(Function(r) String.Join(vbTab, r))).Select(Function(l) "(" & If(l, "").Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj T*")
            Dim lText = "BT /F1 10 Tf 12 TL 40 800 Td " & String.Join(" ", lLines) & " ET"
            Dim lObjects = {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>", "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 5 0 R >> >> /Contents 4 0 R >>",
                            $"<< /Length {lText.Length} >>{vbLf}stream{vbLf}{lText}{vbLf}endstream", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
            Dim lPdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim lOffsets As New List(Of Integer)
            For i = 0 To lObjects.Length - 1
                lOffsets.Add(lPdf.Length)
                lPdf.Append($"{i + 1} 0 obj{vbLf}{lObjects(i)}{vbLf}endobj{vbLf}")
            Next
            Dim lXref = lPdf.Length
            lPdf.Append($"xref{vbLf}0 {lObjects.Length + 1}{vbLf}0000000000 65535 f {vbLf}" & String.Concat(lOffsets.Select(Function(o) o.ToString("D10") & " 00000 n " & vbLf)))
            lPdf.Append($"trailer{vbLf}<< /Size {lObjects.Length + 1} /Root 1 0 R >>{vbLf}startxref{vbLf}{lXref}{vbLf}%%EOF")
            Return New MemoryStream(Encoding.GetEncoding("ISO-8859-1").GetBytes(lPdf.ToString()))
        End Function
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Utilities As UtilitiesService
        ReadOnly Property SqlQueryMethods As SqlQueryMethods
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Utilities As UtilitiesService Implements Interfaces.Factory.IBusinessObjectFactory.Utilities
            Get
                Return New UtilitiesService(Me)
            End Get
        End Property
        Public ReadOnly Property SqlQueryMethods As SqlQueryMethods Implements Interfaces.Factory.IBusinessObjectFactory.SqlQueryMethods
            Get
                Return New SqlQueryMethods()
            End Get
        End Property
    End Class

    Partial Public Class CustomFunctionService
        ' The custom functions of the CustomFunctions setting that implement the interface of the type, by class name.
        Public Function GetCustomFunctionsByType(aType As CustomFunctionType, aInsertBlankFirstValue As Boolean, aSkipBlankValue As Boolean) As List(Of CustomFunctionDTO)
            Dim lInterface = If(aType = CustomFunctionType.MethodCell, GetType(CustomFunctionTypes.IMethodCellFunction), GetType(CustomFunctionTypes.IGenericFunction))
            Dim lResult = mUow.CustomFunctionResolver.GetTypes(Of Object)().Where(Function(t) lInterface.IsAssignableFrom(t)).Select(Function(t) New CustomFunctionDTO With {.Id = t.Name, .Description = t.Name}).ToList()
            If aInsertBlankFirstValue AndAlso Not aSkipBlankValue Then lResult.Insert(0, New CustomFunctionDTO With {.Id = "", .Description = ""})
            Return lResult
        End Function
        ' Object types name the custom-function interface as I<ObjectType>Function; "MethodCell" gives the method-cell functions.
        Public Function GetCustomFunctions(aObjectType As String) As List(Of CustomFunctionDTO)
            Return mUow.CustomFunctionResolver.GetTypes(Of Object)().Where(Function(t) t.GetInterfaces().Any(Function(i) i.Name.Equals($"I{aObjectType}Function", StringComparison.OrdinalIgnoreCase))).Select(Function(t) New CustomFunctionDTO With {.Id = t.Name, .Description = t.Name}).ToList()
        End Function
    End Class

    Partial Public Class SpecificationMaintainerService
        Public Function PEDJobCheck() As Boolean
            Return Uow.Table(Of PEDJobRun)().All().Any(Function(r) r.RunDate.Date = Date.Today)
        End Function
    End Class

    Public Class SqlQueryMethods
        ' Only one read-only SELECT statement is accepted.
        Public Sub ValidateQuery(aQuery As String)
            Dim lQuery = If(aQuery, "").Trim().TrimEnd(";"c)
            If Not Text.RegularExpressions.Regex.IsMatch(lQuery, "^select\s.+\sfrom\s", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline) OrElse lQuery.Contains(";") OrElse Text.RegularExpressions.Regex.IsMatch(lQuery, "\b(insert|update|delete|drop|alter|exec|merge|truncate)\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                Throw New BusinessException("The query is not a valid SELECT statement.")
            End If
        End Sub
    End Class

    Public Class UtilitiesService
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub
        Public Function GetUnits() As List(Of String)
            Return mUow.Table(Of UnitDTO)().All().Select(Function(u) u.ShortDescription).ToList()
        End Function
        Public Function GetUnits(aSpecificationId As Decimal?, aLocationId As Decimal?) As SpecificationUnits
            Return mUow.Table(Of SpecificationUnits)().All().FirstOrDefault(Function(s) Equals(s.Specification, aSpecificationId) AndAlso Equals(s.Location, aLocationId))
        End Function
        Public Function GetTimeAndCountBasedUnits() As List(Of String)
            Return mUow.Table(Of UnitDTO)().All().Where(Function(u) u.IsTimeOrCountBased).Select(Function(u) u.ShortDescription).ToList()
        End Function
        Public Function GetBomUsages() As List(Of BomUsageDTO)
            Return mUow.Table(Of BomUsageDTO)().All()
        End Function
        Public Function GetAllowAnyPref() As Boolean
            Return Boolean.Parse(If(mUow.UserPreferences.GetValue("AllowAnyChildren"), "False"))
        End Function
        ' Whether a stored object of the type (its <ObjectType>FullDTO rows) already has the description or short description.
        Public Function ValidateDescription(aType As ObjectType, aShortDescription As String, aDescription As String) As ValidatedObjectDTO
            Dim lType = GetType(ObjectFactory).Assembly.GetTypes().Single(Function(t) t.Name = aType.ToString() & "FullDTO")
            Dim lRows = DirectCast(GetType(DataStore).GetMethod("Table").MakeGenericMethod(lType).Invoke(mUow.Store, Nothing), IList).Cast(Of Object)().ToList()
            Dim lSame = Function(aName As String, aValue As String) Not String.IsNullOrEmpty(aValue) AndAlso lType.GetProperty(aName) IsNot Nothing AndAlso lRows.Any(Function(r) String.Equals(CStr(lType.GetProperty(aName).GetValue(r)), aValue, StringComparison.OrdinalIgnoreCase))
            Return New ValidatedObjectDTO With {.IsSameShortDescription = lSame("ShortDescription", aShortDescription), .IsSameDescription = lSame("Description", aDescription)}
        End Function
    End Class
End Namespace
