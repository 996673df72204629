' Stand-in for the LIMS business layer's launchpads (on the class the factory's Launchpad property gives, see B4Requests.vb): global and personal launchpads, widgets, task shortcuts, each user's choice (Preference 1 opens the personal launchpad, else the active or the assigned one).
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Model.Launchpad
Imports RnD.Common.Exceptions

Namespace RnD.BusinessLayer.Interfaces.Model.Launchpad
    Public Class LaunchpadDTO
        Public Property Id As Decimal?
        Public Property Description As String
        Public Property IsGlobal As Boolean
        Public Property Widgets As List(Of WidgetDTO)
    End Class

    Public Class WidgetDTO
        Public Property Id As Decimal?
        Public Property Launchpad As Decimal?
        Public Property Title As String
        Public Property SidePanel As Boolean
        Public Property Task As String
        Public Property TaskType As String
    End Class

    Public Class TaskShortcutWidgetDTO : Inherits WidgetDTO
    End Class

    Public Class ShortcutPropertiesDTO
        Public Property Launchpad As Decimal?
        Public Property Task As String
        Public Property TaskType As String
    End Class

    Public Class AssignUnassignLpForUsersDTO
        Public Property Assigned As New List(Of Decimal)
        Public Property Unassigned As New List(Of Decimal)
    End Class

    Public Class LaunchpadUserDTO
        Public Property Id As Decimal?
        Public Property Preference As Integer
        Public Property Personal As Decimal?
        Public Property Assigned As Decimal?
        Public Property Active As Decimal?
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class RequestClassFollowers
        Private ReadOnly Property Launchpads As Table(Of LaunchpadDTO)
            Get
                Return Uow.Table(Of LaunchpadDTO)()
            End Get
        End Property
        Private ReadOnly Property Widgets As Table(Of WidgetDTO)
            Get
                Return Uow.Table(Of WidgetDTO)()
            End Get
        End Property

        Private Function UserChoice(aUserId As Decimal) As LaunchpadUserDTO
            Return If(Uow.Table(Of LaunchpadUserDTO)().Find(aUserId), New LaunchpadUserDTO With {.Id = aUserId})
        End Function
        Private Function MyChoice() As LaunchpadUserDTO
            Dim lUser = Uow.Table(Of UserFullDTO)().All().FirstOrDefault(Function(u) String.Equals(u.Name, Uow.User.DatabaseUser, StringComparison.OrdinalIgnoreCase))
            If lUser Is Nothing Then Throw New BusinessException($"{Uow.User.DatabaseUser} is not a user.")
            Return UserChoice(lUser.Id)
        End Function
        Private Sub SaveChoice(aChoice As LaunchpadUserDTO)
            Uow.Table(Of LaunchpadUserDTO)().Save(aChoice)
        End Sub

        Public Function GetLaunchpadById(aId As Decimal?) As LaunchpadDTO
            Dim lLaunchpad = Samples.Copy(Of LaunchpadDTO)(Launchpads.Find(aId))
            If lLaunchpad Is Nothing Then Throw New BusinessException($"Launchpad {aId} does not exist.")
            lLaunchpad.Widgets = Widgets.All().Where(Function(w) w.Launchpad = lLaunchpad.Id).ToList()
            Return lLaunchpad
        End Function
        Public Function GetLaunchpad() As LaunchpadDTO
            Dim lChoice = MyChoice()
            Dim lId = If(lChoice.Preference = 1 AndAlso lChoice.Personal IsNot Nothing, lChoice.Personal, If(lChoice.Active, If(lChoice.Assigned, Launchpads.All().FirstOrDefault(Function(l) l.IsGlobal)?.Id)))
            Return If(lId Is Nothing, Nothing, GetLaunchpadById(lId))
        End Function
        Public Function GetLaunchpadPreference() As Integer
            Return MyChoice().Preference
        End Function
        Public Function GetLaunchpadPersonal() As Decimal
            Return If(MyChoice().Personal, 0D)
        End Function
        Public Function GetLaunchpadAssigned() As Decimal
            Return If(MyChoice().Assigned, 0D)
        End Function
        Public Function GetGlobalLaunchpads() As IEnumerable(Of LaunchpadDTO)
            Return Launchpads.All().Where(Function(l) l.IsGlobal).ToList()
        End Function
        Public Function GetSidePanelWidgets(aId As Decimal) As IEnumerable(Of WidgetDTO)
            Return Widgets.All().Where(Function(w) w.Launchpad = aId AndAlso w.SidePanel).ToList()
        End Function
        Public Function GetShortcutsAdditionalProperties(aIds As Decimal()) As Dictionary(Of Decimal, ShortcutPropertiesDTO)
            Return Widgets.All().Where(Function(w) If(aIds, {}).Contains(CDec(w.Id)) AndAlso w.Task IsNot Nothing).ToDictionary(Function(w) CDec(w.Id), Function(w) New ShortcutPropertiesDTO With {.Launchpad = w.Launchpad, .Task = w.Task, .TaskType = w.TaskType})
        End Function

        Private Sub Store(aLaunchpad As LaunchpadDTO)
            Dim lLaunchpad = Launchpads.Save(Samples.Copy(Of LaunchpadDTO)(aLaunchpad))
            aLaunchpad.Id = lLaunchpad.Id
            If aLaunchpad.Widgets Is Nothing Then lLaunchpad.Widgets = Nothing : Return
            Widgets.All().Where(Function(w) w.Launchpad = lLaunchpad.Id AndAlso Not aLaunchpad.Widgets.Any(Function(n) Equals(n.Id, w.Id))).ToList().ForEach(AddressOf Widgets.Delete)
            For Each lWidget In aLaunchpad.Widgets
                lWidget.Launchpad = lLaunchpad.Id
                Widgets.Save(lWidget)
            Next
            lLaunchpad.Widgets = Nothing
        End Sub
        Private Sub Discard(aId As Decimal?)
            Dim lLaunchpad = Launchpads.Find(aId)
            If lLaunchpad Is Nothing Then Throw New BusinessException($"Launchpad {aId} does not exist.")
            Widgets.All().Where(Function(w) w.Launchpad = aId).ToList().ForEach(AddressOf Widgets.Delete)
            Launchpads.Delete(lLaunchpad)
        End Sub

        Public Sub UpdateLaunchpad(aOriginal As LaunchpadDTO, aLaunchpad As LaunchpadDTO)
            Store(aLaunchpad)
        End Sub
        Public Sub CreateGlobalLaunchpad(aLaunchpad As LaunchpadDTO)
            aLaunchpad.IsGlobal = True
            Store(aLaunchpad)
        End Sub
        Public Sub DiscardGlobalLaunchpad(aId As Decimal)
            Discard(aId)
            For Each lChoice In Uow.Table(Of LaunchpadUserDTO)().All().Where(Function(c) Equals(c.Assigned, aId) OrElse Equals(c.Active, aId))
                If lChoice.Assigned = aId Then lChoice.Assigned = Nothing
                If lChoice.Active = aId Then lChoice.Active = Nothing
                SaveChoice(lChoice)
            Next
        End Sub
        Public Sub CreateCustomLaunchpad(aLaunchpad As LaunchpadDTO)
            Dim lChoice = MyChoice()
            If lChoice.Personal IsNot Nothing Then Discard(lChoice.Personal)
            aLaunchpad.Id = Nothing
            aLaunchpad.IsGlobal = False
            Store(aLaunchpad)
            lChoice.Personal = aLaunchpad.Id
            SaveChoice(lChoice)
        End Sub
        Public Sub DiscardCustomLaunchpad()
            Dim lChoice = MyChoice()
            If lChoice.Personal Is Nothing Then Return
            Discard(lChoice.Personal)
            lChoice.Personal = Nothing
            SaveChoice(lChoice)
        End Sub
        Public Sub SaveTaskShortcutWidget(aWidget As TaskShortcutWidgetDTO)
            If Launchpads.Find(aWidget.Launchpad) Is Nothing Then Throw New BusinessException($"Launchpad {aWidget.Launchpad} does not exist.")
            Widgets.Save(aWidget)
        End Sub
        Public Sub DeleteWidget(aWidget As WidgetDTO)
            Widgets.Delete(aWidget)
        End Sub
        Public Sub SetLaunchpadPref(aPreference As Decimal)
            Dim lChoice = MyChoice()
            lChoice.Preference = CInt(aPreference)
            SaveChoice(lChoice)
        End Sub
        Public Sub SetActiveLaunchpad(aId As Decimal)
            Dim lChoice = MyChoice()
            lChoice.Active = GetLaunchpadById(aId).Id
            SaveChoice(lChoice)
        End Sub
        Public Sub SetLaunchpadUsPref(aPreference As Decimal, aUsers As Decimal())
            For Each lUser In If(aUsers, {})
                Dim lChoice = UserChoice(lUser)
                lChoice.Preference = CInt(aPreference)
                SaveChoice(lChoice)
            Next
        End Sub
        Public Sub SetAssignedUsLp(aId As Decimal, aUsers As AssignUnassignLpForUsersDTO)
            For Each lUser In aUsers.Assigned
                Dim lChoice = UserChoice(lUser)
                lChoice.Assigned = aId
                SaveChoice(lChoice)
            Next
            For Each lUser In aUsers.Unassigned.Where(Function(u) Equals(UserChoice(u).Assigned, aId))
                Dim lChoice = UserChoice(lUser)
                lChoice.Assigned = Nothing
                SaveChoice(lChoice)
            Next
        End Sub
    End Class
End Namespace
