' Stand-in for the LIMS business layer's version helper: the stored versions of the objects of a type whose key values match.
Imports System.Reflection
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property VersionHelper As VersionHelper
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property VersionHelper As VersionHelper Implements Interfaces.Factory.IBusinessObjectFactory.VersionHelper
            Get
                Return New VersionHelper(Me)
            End Get
        End Property
    End Class

    Public Class VersionHelper
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub
        ' Objects of a type are the rows of its <Type>FullDTO table; every key name must match a property holding that value.
        Public Function GetVersions(aType As ObjectType, aKeys As Dictionary(Of String, String)) As Decimal()
            Dim lType = GetType(ObjectFactory).Assembly.GetTypes().FirstOrDefault(Function(t) t.Name = aType.ToString() & "FullDTO")
            Dim lVersion = lType?.GetProperty("Version")
            If lVersion Is Nothing Then Throw New BusinessException($"{aType} objects have no versions.")
            Dim lFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
            SyncLock mUow.Store.SyncRoot
                Dim lRows = DirectCast(GetType(DataStore).GetMethod("Table").MakeGenericMethod(lType).Invoke(mUow.Store, Nothing), IList).Cast(Of Object)()
                Return lRows.Where(Function(r) If(aKeys, New Dictionary(Of String, String)).All(Function(k) DataStore.KeyText(lType.GetProperty(k.Key, lFlags)?.GetValue(r)).Equals(k.Value, StringComparison.OrdinalIgnoreCase))) _
                            .Select(Function(r) CDec(lVersion.GetValue(r))).Distinct().OrderBy(Function(v) v).ToArray()
            End SyncLock
        End Function
    End Class
End Namespace
