' Example caller: creates LicenseService and runs the job named by the first argument.
'   login PROGNO APPCODE SERIAL USERID USERPASS USERNAME MSGFLAG
'   logout|check|dates PROGNO APPCODE SERIAL USERID USERPASS USERNAME
'   md5 TEXT | protect TEXT | unprotect TEXT
Module Program

    Sub Main(ByVal args() As String)
        Dim service As New WelvoNo.LicenseService()
        Dim licence As WelvoNo.IWelvoNo = service
        Select Case args(0)
            Case "login"
                Console.WriteLine(licence.login(CInt(args(1)), args(2), args(3), args(4), args(5), args(6), CInt(args(7))))
            Case "logout"
                Console.WriteLine(licence.logout(CInt(args(1)), args(2), args(3), args(4), args(5), args(6)))
            Case "check"
                Console.WriteLine(licence.LCheck(CInt(args(1)), args(2), args(3), args(4), args(5), args(6)))
            Case "dates"
                Dim lim_date As String = Nothing, now_date As String = Nothing, ModeFlag As Integer
                Console.WriteLine(licence.GetLicenseDates(CInt(args(1)), args(2), args(3), args(4), args(5), args(6), lim_date, now_date, ModeFlag))
                Console.WriteLine(lim_date)
                Console.WriteLine(now_date)
                Console.WriteLine(ModeFlag)
            Case "md5"
                Console.WriteLine(licence.getMd5Hash(args(1)))
            Case "protect"
                Console.WriteLine(service.ProtectedString(args(1)))
            Case "unprotect"
                Console.WriteLine(service.UnProtectedString(args(1)))
        End Select
    End Sub

End Module
