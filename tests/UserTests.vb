Public Class UserTests

    Private ReadOnly _users As New UserService()

    <Fact>
    Public Sub SignInNeedsAnActiveUserWithThatPassword()
        Dim name = Unique("user"), inactive = Unique("user")
        NewUser(name)
        NewUser(inactive, active:=False)
        Dim security = New SecurityService(Cs)
        Assert.True(security.IsValidUser(name, "secret"))
        Assert.False(security.IsValidUser(name, "Secret"))
        Assert.False(security.IsValidUser(inactive, "secret"))
        Assert.False(security.IsValidUser(Unique("nobody"), "secret"))
        Assert.Throws(Of ArgumentException)(Function() security.IsValidUser(name, " "))
    End Sub

    <Fact>
    Public Sub RolesGrantSecurityKeys()
        Dim name = Unique("user")
        Dim userId = NewUser(name)
        Dim roleName = Unique("role")
        Dim roleId = Sql("INSERT INTO roles (name) VALUES ($1) RETURNING id", roleName)
        Sql("INSERT INTO role_security_keys VALUES ($1, 'EditTitles')", roleId)
        Dim security = New SecurityService()
        Assert.False(security.IsUserAuthorized(name, "EditTitles"))

        _users.SaveUserRole(userId, roleId, True)
        _users.SaveUserRole(userId, roleId, True)
        Assert.True(security.IsUserAuthorized(name, "EditTitles"))
        Assert.False(security.IsUserAuthorized(name, "DeleteTitles"))
        Assert.Equal({roleName}, _users.GetUsersWithRoles().Single(Function(u) u.UserId = userId).Roles)

        _users.SaveUserRole(userId, roleId, False)
        Assert.False(security.IsUserAuthorized(name, "EditTitles"))
        Assert.Empty(_users.GetUsersWithRoles().Single(Function(u) u.UserId = userId).Roles)
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() _users.SaveUserRole(userId, 0, True))
    End Sub

    <Fact>
    Public Sub GetUserReadsTheStoredRecord()
        Dim name = Unique("user")
        Dim userId = NewUser(name)
        Sql("UPDATE users SET display_name = 'Pat Doe', is_public_printing_user = TRUE WHERE id = $1", userId)
        Dim user = _users.GetUser(name)
        Assert.Equal((userId, "Pat Doe", True), (user.Id, user.DisplayName, user.IsActive))
        Assert.True(_users.IsPublicPrintingUser(userId))
        Assert.False(_users.IsPublicPrintingUser(NewUser(Unique("user"))))
        Assert.Null(_users.GetUser(Unique("nobody")))
    End Sub

    <Fact>
    Public Sub UsersForSelectionLeaveOutInactiveUsersUnlessAsked()
        Dim active = Unique("b"), inactive = Unique("a")
        NewUser(active)
        NewUser(inactive, active:=False)
        Dim names = _users.GetUsersForSelection(New UserCriteria()).Select(Function(item) item.Name).ToList()
        Assert.Contains(active, names)
        Assert.DoesNotContain(inactive, names)
        names = _users.GetUsersForSelection(New UserCriteria With {.IncludeInactive = True}).Select(Function(item) item.Name).ToList()
        Assert.True(names.IndexOf(inactive) < names.IndexOf(active))
        Assert.Throws(Of ArgumentNullException)(Function() _users.GetUsersForSelection(Nothing))
    End Sub

    <Fact>
    Public Sub UserDepartmentsAreThoseTheUserMayWorkIn()
        Dim userId = NewUser(Unique("user"))
        Dim departmentId = NewDepartment()
        NewDepartment()
        Sql("INSERT INTO user_departments VALUES ($1, $2)", userId, departmentId)
        Assert.Equal({departmentId}, _users.GetUserDepartments(userId))
    End Sub

    <Fact>
    Public Sub EmailAddressBookAddsUsedAddressesOnce()
        Dim userId = NewUser(Unique("user"))
        _users.UpdateUserEmailAddressList(New List(Of String) From {"b@example.org", "a@example.org", "b@example.org"}, userId)
        _users.UpdateUserEmailAddressList(New List(Of String) From {"a@example.org"}, userId)
        Assert.Equal({"a@example.org", "b@example.org"}, _users.GetUserEmailAddressListing(userId).Select(Function(e) e.Address))
        _users.RemoveUserEmailAddress(userId, "a@example.org")
        Assert.Equal({"b@example.org"}, _users.GetUserEmailAddressListing(userId).Select(Function(e) e.Address))
        Assert.Throws(Of ArgumentException)(Sub() _users.UpdateUserEmailAddressList(New List(Of String) From {"c@example.org", ""}, userId))
        Assert.Single(_users.GetUserEmailAddressListing(userId))
    End Sub

    <Fact>
    Public Sub EmailSignatureIsStoredAndReadBack()
        Dim userId = NewUser(Unique("user"))
        Assert.Equal("", _users.GetEmailSignature(userId))
        _users.SaveEmailSignature(userId, "Regards," & vbLf & "Pat")
        Assert.Equal("Regards," & vbLf & "Pat", _users.GetEmailSignature(userId))
    End Sub

End Class
