Imports LordeNix

' Uses the library the way the program's forms do: creates two users, finds one by name and
' password, logs one in and prints a few of its rights and the user list.
Module Program
    Sub Main()
        Dim users As New clsUsers
        Console.WriteLine("Save: " & users.Save("admin", "secret", enmSecurityUserLevel.Admin))
        Console.WriteLine("Save: " & users.Save(" operator ", "1234", enmSecurityUserLevel.Limited))
        Dim found As String = users.Find("Operator", "1234")
        Console.WriteLine("Find(OPERATOR, 1234): " & found)

        Dim security As New clsSecurityManager
        Console.WriteLine("InitUsers: " & security.InitUsers(CInt(found.Split("~"c)(0))))
        Console.WriteLine("level: " & security.m_UserInfo.iLevel.ToString)
        Console.WriteLine("setting: " & security.m_UserInfo.bAccessToSetting)
        Console.WriteLine("phone book: " & security.m_UserInfo.bAccessToRPhoneBook)
        Console.WriteLine("records list: " & security.m_UserInfo.bAccessToRRecordsList)
        Console.WriteLine("AllUsers: " & users.AllUsers())
    End Sub
End Module
