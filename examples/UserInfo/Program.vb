Imports ADFinder.Utils

''' <summary>
''' Signs a user in against the directory and prints the user's properties and groups:
'''   UserInfo LDAP_PATH USER_PRINCIPAL_NAME PASSWORD DOMAIN
''' The groups are read through OLEDBConn with the account of ADConfig.xml (ConfigReader).
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 4 Then
            Console.WriteLine("usage: UserInfo LDAP_PATH USER_PRINCIPAL_NAME PASSWORD DOMAIN")
            Return 2
        End If

        Dim check As New ADCheck(args(0))
        If Not check.IsAuthenticated(args(1), args(2), args(3)) Then
            Console.WriteLine("Not authenticated: " & args(1))
            Return 1
        End If
        Console.WriteLine("Authenticated: " & check.UserCN)

        For Each item As CustomItem In check.GetUserProperties("title", "department", "mail", "telephoneNumber", "physicalDeliveryOfficeName")
            Console.WriteLine("  " & item.Name & ": " & CStr(item.Value))
        Next

        ' One row for the user and one for each group reached, parent_id naming the row it was
        ' reached from.
        Dim rows As DataTable = check.UserGroups.Tables("UsersTbl")
        Console.WriteLine("Groups:")
        For Each row As DataRow In rows.Rows
            If Not IsDBNull(row("parent_id")) Then
                Console.WriteLine("  " & CStr(row("cn")) & "  (through " & CStr(rows.Select("id=" & CStr(row("parent_id")))(0)("cn")) & ")")
            End If
        Next
        Return 0
    End Function

End Module
