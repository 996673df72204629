Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B3: methods, results and charts through the running app.
<Collection("Backend")>
Public Class MethodsResultsChartsTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    <Fact>
    Public Sub FormatsValuesWithTheSystemFormats()
        Assert.Equal("3.142", Host.Json("FormatValue/FormatValue", New With {.DecimalValue = 3.14159D, .Format = "0.000"})("StringValue").ToString())
        ' Without a format the system default applies; a text that is no number stays as it is.
        Assert.Equal(2.5D, Host.Json("FormatValue/FormatValue", New With {.StringValue = "2.499"})("DecimalValue").Value(Of Decimal))
        Assert.Equal("n.d.", Host.Json("FormatValue/FormatValue", New With {.StringValue = "n.d."})("StringValue").ToString())
        Assert.Equal("0.00", Host.Json("FormatValue/GetDefaultSystemFormat").ToString())
        Assert.Equal({"0.000", "0.0"}, Host.Json("FormatValue/GetVariableFormatRanges?count=2").Select(Function(f) f("Format").ToString()))
        Assert.Equal(3, Host.Json("FormatValue/GetVariableFormatRanges?count=").Count())
    End Sub

    <Fact>
    Public Sub LooksUpValueLists()
        Assert.Equal({"Red", "Blue"}, Host.Json("FormatValue/GetLookUpValues/Color").Select(Function(l) l("Description").ToString()))
        Assert.Equal(3, Host.Json("FormatValue/GetLookUpValues").Count())
    End Sub
End Class
