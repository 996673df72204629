' Stand-in for the LIMS database: one in-memory store per database (connection) name, shared by every unit of work of the process.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json.Linq

Namespace RnD.BusinessLayer
    Public Class DataStore
        Private Shared ReadOnly All As New ConcurrentDictionary(Of String, DataStore)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mTables As New Dictionary(Of Type, IList)
        Public ReadOnly SyncRoot As New Object

        Public Shared Function [For](aDatabase As String) As DataStore
            Return All.GetOrAdd(If(aDatabase, ""), Function(x) Load(x))
        End Function

        ' A database starts with the rows of App_Data/<name>.json and App_Data/<name>.*.json, if any: {"TypeName": [rows], ...}.
        Private Shared Function Load(aDatabase As String) As DataStore
            Dim lStore As New DataStore
            Dim lFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data")
            If Not Directory.Exists(lFolder) Then Return lStore
            For Each lFile In Directory.GetFiles(lFolder, aDatabase & ".json").Concat(Directory.GetFiles(lFolder, aDatabase & ".*.json"))
                For Each lRows As JProperty In JObject.Parse(File.ReadAllText(lFile)).Properties()
                    Dim lType = GetType(DataStore).Assembly.GetTypes().Single(Function(t) t.Name = lRows.Name)
                    Dim lList = DirectCast(lRows.Value.ToObject(GetType(List(Of )).MakeGenericType(lType)), IList)
                    If lStore.mTables.ContainsKey(lType) Then
                        For Each lRow In lList : lStore.mTables(lType).Add(lRow) : Next
                    Else
                        lStore.mTables(lType) = lList
                    End If
                Next
            Next
            Return lStore
        End Function

        Public Function Table(Of T)() As List(Of T)
            SyncLock SyncRoot
                If Not mTables.ContainsKey(GetType(T)) Then mTables(GetType(T)) = New List(Of T)
                Return DirectCast(mTables(GetType(T)), List(Of T))
            End SyncLock
        End Function

        Public Function NextId(Of T)() As Decimal
            SyncLock SyncRoot
                Return Table(Of T)().Select(Function(x) CDec(If(KeyOf(x)(0), 0D))).DefaultIfEmpty(0D).Max() + 1D
            End SyncLock
        End Function

        ''' Id, then Version where the type has one.
        Public Shared Function KeyOf(aItem As Object) As Object()
            Dim lType = aItem.GetType()
            Return {"Id", "Version"}.Select(Function(n) lType.GetProperty(n, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)).Where(Function(p) p IsNot Nothing).Select(Function(p) p.GetValue(aItem)).ToArray()
        End Function

        Public Shared Function SameKey(a As Object, b As Object) As Boolean
            Return KeyOf(a).Select(AddressOf KeyText).SequenceEqual(KeyOf(b).Select(AddressOf KeyText))
        End Function

        ' A key as text: 4 and 4.0 are the same decimal key.
        Public Shared Function KeyText(aKey As Object) As String
            Return If(TypeOf aKey Is Decimal, CDec(aKey).ToString("G29", Globalization.CultureInfo.InvariantCulture), If(aKey?.ToString(), ""))
        End Function
    End Class

    ''' A generic in-memory table of one DTO kind, read from the store and written through the unit of work.
    Partial Public Class Table(Of T As Class)
        Protected ReadOnly Uow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            Uow = aUow
        End Sub

        Public Function All() As List(Of T)
            SyncLock Uow.Store.SyncRoot
                Return Uow.Store.Table(Of T)().ToList()
            End SyncLock
        End Function

        Public Function Find(ParamArray aKey As Object()) As T
            Return All().FirstOrDefault(Function(x) DataStore.KeyOf(x).Take(aKey.Length).Select(AddressOf DataStore.KeyText).SequenceEqual(aKey.Select(AddressOf DataStore.KeyText)))
        End Function

        ''' Stages an insert or replace; gives the item a new id when it has none.
        Public Function Save(aItem As T) As T
            Dim lId = aItem.GetType().GetProperty("Id", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If lId IsNot Nothing AndAlso lId.CanWrite AndAlso {GetType(Decimal), GetType(Decimal?)}.Contains(lId.PropertyType) AndAlso CDec(If(lId.GetValue(aItem), 0D)) <= 0 Then
                lId.SetValue(aItem, Uow.Store.NextId(Of T)() + Uow.Pending.Count)
            End If
            Uow.Stage(Sub(s)
                          Dim lTable = s.Table(Of T)()
                          lTable.RemoveAll(Function(x) DataStore.SameKey(x, aItem))
                          lTable.Add(aItem)
                      End Sub)
            Return aItem
        End Function

        Public Sub Delete(aItem As T)
            Uow.Stage(Sub(s) s.Table(Of T)().RemoveAll(Function(x) DataStore.SameKey(x, aItem)))
        End Sub
    End Class
End Namespace
