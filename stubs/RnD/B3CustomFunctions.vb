' Stand-in for the LIMS business layer's custom functions: a resolver that finds them by class name among the types of the CustomFunctions app setting, method-cell validation and calculation through them, and two example functions.
Imports System.Configuration
Imports System.Globalization
Imports RnD.BusinessLayer
Imports RnD.BusinessLayer.Interfaces.CustomFunctions
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.CustomFunctionTypes

Namespace RnD.Common.Enums
    Public Enum PostActionType
        Calculation
        Validation
    End Enum
End Namespace

Namespace RnD.CustomFunctionTypes
    Public Interface IGenericFunction
        Function Execute(aContext As String) As Object
    End Interface

    Public Interface IMethodCellFunction
        Function Execute(aMethod As MethodFullDTO, aCellId As Decimal?, aActionType As PostActionType) As List(Of String)
    End Interface
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class MethodCellHeaderDTO
        Public Property CustomFunction As String
    End Class

    Public Interface IValidationResultDTO(Of T)
        ReadOnly Property IsValid As Boolean
        Property Messages As List(Of String)
        Property Result As T
    End Interface

    Public Class ValidationResultDTO(Of T)
        Implements IValidationResultDTO(Of T)
        Public ReadOnly Property IsValid As Boolean Implements IValidationResultDTO(Of T).IsValid
            Get
                Return Messages.Count = 0
            End Get
        End Property
        Public Property Messages As List(Of String) Implements IValidationResultDTO(Of T).Messages
        Public Property Result As T Implements IValidationResultDTO(Of T).Result
    End Class

    Public Class PostActionResult(Of T)
        Public Property ActionType As PostActionType
        Public Property Messages As List(Of String)
        Public Property Result As T
    End Class

    Public Class BasicCalculationDTO
        Public Property Method As MethodFullDTO
        Public Property TargetCellId As Decimal?
        Public Property SourceCellIds As List(Of Decimal?)
        Public Property Operation As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.CustomFunctions
    Public Interface ICustomFunctionResolver
        Function GetCustomFunction(Of T)(aName As String) As T
    End Interface
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property CustomFunctionResolver As CustomFunctionResolver
        ReadOnly Property CustomFunction As CustomFunctionService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property CustomFunctionResolver As CustomFunctionResolver Implements Interfaces.Factory.IBusinessObjectFactory.CustomFunctionResolver
            Get
                Return New CustomFunctionResolver(Me)
            End Get
        End Property
        Public ReadOnly Property CustomFunction As CustomFunctionService Implements Interfaces.Factory.IBusinessObjectFactory.CustomFunction
            Get
                Return New CustomFunctionService(Me)
            End Get
        End Property
    End Class

    Partial Public Class MethodCellDefinition
        Public Property CustomFunction As String
    End Class

    Public Class CustomFunctionResolver
        Implements ICustomFunctionResolver
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub
        Public Function GetTypes(Of T)() As List(Of Type)
            Return If(ConfigurationManager.AppSettings("CustomFunctions"), "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(n) Type.GetType(n.Trim(), True)).Where(Function(x) GetType(T).IsAssignableFrom(x)).ToList()
        End Function
        ' Nothing when no listed type of that kind has the name.
        Public Function GetCustomFunction(Of T)(aName As String) As T Implements ICustomFunctionResolver.GetCustomFunction
            Dim lType = GetTypes(Of T)().FirstOrDefault(Function(x) x.Name.Equals(aName, StringComparison.OrdinalIgnoreCase))
            If lType Is Nothing Then Return Nothing
            Return CType(If(lType.GetConstructor({GetType(ObjectFactory)}) IsNot Nothing, Activator.CreateInstance(lType, mUow), Activator.CreateInstance(lType)), T)
        End Function
        Public Function GetRequired(Of T)(aName As String) As T
            Dim lFunction = GetCustomFunction(Of T)(aName)
            If lFunction Is Nothing Then Throw New BusinessException($"Custom function {aName} of type {GetType(T).Name} not found.")
            Return lFunction
        End Function
    End Class

    Public Class CustomFunctionService
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub
        Public Function GetPostBackCustomFunctions() As List(Of String)
            Return mUow.CustomFunctionResolver.GetTypes(Of IMethodCellFunction)().Select(Function(x) x.Name).ToList()
        End Function
        Public Function CalculationFunctionPostBack(aCellId As Decimal?, aFunction As String, aMethod As MethodFullDTO, aType As PostActionType) As PostActionResult(Of MethodFullDTO)
            Dim lNames = If(aFunction IsNot Nothing, {aFunction}, aMethod.MethodCells.Select(Function(c) c.CustomFunction).Where(Function(n) Not String.IsNullOrEmpty(n)).Distinct())
            Return New PostActionResult(Of MethodFullDTO) With {.ActionType = aType, .Messages = lNames.SelectMany(Function(n) mUow.CustomFunctionResolver.GetRequired(Of IMethodCellFunction)(n).Execute(aMethod, aCellId, aType)).ToList(), .Result = aMethod}
        End Function
        Public Function ExecuteSimpleNumericCalculation(aOptions As BasicCalculationDTO) As PostActionResult(Of MethodFullDTO)
            Dim lValues = aOptions.Method.MethodCells.Where(Function(c) aOptions.SourceCellIds.Contains(c.CellId)).Select(Function(c) Decimal.Parse(c.Value, CultureInfo.InvariantCulture)).ToList()
            Dim lTarget = aOptions.Method.MethodCells.First(Function(c) c.CellId = aOptions.TargetCellId)
            Dim lResult As Decimal
            Select Case aOptions.Operation
                Case "Sum" : lResult = lValues.Sum()
                Case "Average" : lResult = lValues.Average()
                Case "Min" : lResult = lValues.Min()
                Case "Max" : lResult = lValues.Max()
                Case Else : Throw New BusinessException($"Unknown calculation {aOptions.Operation}.")
            End Select
            lTarget.Value = mUow.ValueFormatter.FormatResult(lResult, Nothing, lTarget.Format).StringValue
            Return New PostActionResult(Of MethodFullDTO) With {.ActionType = PostActionType.Calculation, .Messages = New List(Of String), .Result = aOptions.Method}
        End Function
    End Class

    Partial Public Class SampleMethodCells
        Public Function Validate(aCellId As Decimal, aTargetCf As String, aMethod As MethodFullDTO) As ValidationResultDTO(Of MethodFullDTO)
            Dim lMessages = If(String.IsNullOrEmpty(aTargetCf), New List(Of String), Uow.CustomFunctionResolver.GetRequired(Of IMethodCellFunction)(aTargetCf).Execute(aMethod, aCellId, PostActionType.Validation))
            Dim lCell = aMethod.MethodCells.First(Function(c) c.CellId = aCellId)
            Dim lList = GetValueListForMethodCell(aMethod.MethodId, aCellId, lCell.CellVersion).Values
            If lList.Count > 0 AndAlso Not String.IsNullOrEmpty(lCell.Value) AndAlso Not lList.Any(Function(v) v.Value = lCell.Value) Then lMessages.Add($"{lCell.Value} is not in the value list of {lCell.Description}.")
            Return New ValidationResultDTO(Of MethodFullDTO) With {.Messages = lMessages, .Result = aMethod}
        End Function
    End Class
End Namespace

Namespace RnD.CustomFunctions.Examples
    Public Class LossOnDrying
        Implements IMethodCellFunction
        Public Function Execute(aMethod As MethodFullDTO, aCellId As Decimal?, aActionType As PostActionType) As List(Of String) Implements IMethodCellFunction.Execute
            Dim lCell = Function(aName As String) aMethod.MethodCells.FirstOrDefault(Function(c) c.Description = aName)
            Dim lBefore, lAfter As Decimal
            If Not Decimal.TryParse(lCell("Weight before")?.Value, NumberStyles.Float, CultureInfo.InvariantCulture, lBefore) OrElse Not Decimal.TryParse(lCell("Weight after")?.Value, NumberStyles.Float, CultureInfo.InvariantCulture, lAfter) OrElse lBefore <= 0 Then Return New List(Of String) From {"Both weights are needed."}
            If lAfter > lBefore Then Return New List(Of String) From {"Weight after exceeds weight before."}
            If aActionType = PostActionType.Calculation Then lCell("Loss %").Value = ((lBefore - lAfter) / lBefore * 100).ToString("0.00", CultureInfo.InvariantCulture)
            Return New List(Of String)
        End Function
    End Class

    Public Class CancelSampleMethod
        Implements IGenericFunction
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub
        Public Function Execute(aContext As String) As Object Implements IGenericFunction.Execute
            Dim lMethod = mUow.SampleParameterMethods.Find(Decimal.Parse(aContext, CultureInfo.InvariantCulture))
            If lMethod Is Nothing Then Throw New BusinessException($"Method {aContext} does not exist.")
            lMethod = SampleParameterMethods.Clone(Of MethodFullDTO)(lMethod)
            lMethod.Status = SampleParameterMethods.CancelledMethodStatus
            Return SampleParameterMethods.Clone(Of MethodHeaderDTO)(mUow.SampleParameterMethods.Save(lMethod))
        End Function
    End Class
End Namespace
