''' <summary>
''' Integration tests of SecurityService and UserService: sign-in, role-based security keys, user
''' lookup, selection lists, the email address book and the signature.
''' </summary>
Public Class UserTests

    Private ReadOnly _users As New UserService()

    ''' <summary>
    ''' Looks up the generated user name, since the services take user names rather than ids.
    ''' </summary>
    Private Function UserName(userId As Integer) As String
        Return Sql("SELECT user_name FROM users WHERE id = $1", userId)
    End Function

    <Fact>
    Public Sub SignInNeedsAnActiveUserWithThatPassword()
        Dim security = New SecurityService(Cs), name = UserName(NewUser())
        Assert.True(security.IsValidUser(name, "secret"))
        ' Passwords are compared case-sensitively, an inactive user fails even with the right
        ' password, and a blank password throws.
        Assert.False(security.IsValidUser(name, "Secret"))
        Assert.False(security.IsValidUser(UserName(NewUser(active:=False)), "secret"))
        Assert.Throws(Of ArgumentException)(Function() security.IsValidUser(name, " "))
    End Sub

    <Fact>
    Public Sub RolesGrantSecurityKeys()
        Dim userId = NewUser(), security = New SecurityService()
        Dim roleId = Sql("INSERT INTO roles (name) VALUES ($1) RETURNING id", Unique("role"))
        Sql("INSERT INTO role_security_keys VALUES ($1, 'EditTitles')", roleId)
        _users.SaveUserRole(userId, roleId, True)
        ' The repeated grant must not duplicate the role, as the single role listed below
        ' confirms.
        _users.SaveUserRole(userId, roleId, True)
        Assert.True(security.IsUserAuthorized(UserName(userId), "EditTitles"))
        Assert.False(security.IsUserAuthorized(UserName(userId), "Delete"))
        Assert.Single(_users.GetUsersWithRoles().Single(Function(u) u.UserId = userId).Roles)
        ' Revoking the role takes away the key it granted.
        _users.SaveUserRole(userId, roleId, False)
        Assert.False(security.IsUserAuthorized(UserName(userId), "EditTitles"))
    End Sub

    <Fact>
    Public Sub GetUserReadsTheStoredRecord()
        Dim userId = NewUser()
        Sql("UPDATE users SET display_name = 'Pat', is_public_printing_user = TRUE WHERE id = $1", userId)
        Assert.Equal("Pat", _users.GetUser(UserName(userId)).DisplayName)
        Assert.True(_users.IsPublicPrintingUser(userId))
        ' A fresh user has the printing flag unset, and an unknown name gives Nothing.
        Assert.False(_users.IsPublicPrintingUser(NewUser()))
        Assert.Null(_users.GetUser("nobody"))
    End Sub

    <Fact>
    Public Sub UsersForSelectionLeaveOutInactiveUsersUnlessAsked()
        Dim inactive = UserName(NewUser(active:=False))
        Assert.DoesNotContain(_users.GetUsersForSelection(New UserCriteria()), Function(item) item.Name = inactive)
        Assert.Contains(_users.GetUsersForSelection(New UserCriteria With {.IncludeInactive = True}), Function(item) item.Name = inactive)
    End Sub

    <Fact>
    Public Sub EmailAddressBookAddsUsedAddressesOnce()
        Dim userId = NewUser()
        ' The first list repeats b@x and the second call repeats a@x, yet each address is stored
        ' once and listed in address order.
        _users.UpdateUserEmailAddressList(New List(Of String) From {"b@x", "a@x", "b@x"}, userId)
        _users.UpdateUserEmailAddressList(New List(Of String) From {"a@x"}, userId)
        Assert.Equal({"a@x", "b@x"}, _users.GetUserEmailAddressListing(userId).Select(Function(e) e.Address))
        _users.RemoveUserEmailAddress(userId, "b@x")
        Assert.Single(_users.GetUserEmailAddressListing(userId))
    End Sub

    <Fact>
    Public Sub EmailSignatureIsStoredAndReadBack()
        Dim userId = NewUser()
        ' A new user has no signature and reads back an empty string.
        Assert.Equal("", _users.GetEmailSignature(userId))
        _users.SaveEmailSignature(userId, "Regards")
        Assert.Equal("Regards", _users.GetEmailSignature(userId))
    End Sub

End Class
