''' <summary>
''' Contract for checking a software license against a server. The login, logout, LCheck and
''' GetLicenseDates methods all take the same identity arguments: program number, application code,
''' serial number, and user ID, password and name. login adds a message flag. GetLicenseDates
''' returns the limit date, the current date and a mode flag through ByRef parameters, with a
''' Boolean for success. The other three return an Integer. getMd5Hash turns a string into hash
''' text. LicenseService in this document implements it.
''' </summary>
Public Interface IWelvoNo
    Function login(ByVal ProgNO As Integer, _
                      ByVal AppCode As String, _
                      ByVal SerialNumber As String, _
                      ByVal UserID As String, _
                      ByVal UserPass As String, _
                      ByVal UserName As String, _
                      ByVal MsgFlag As Integer _
                      ) As Integer
    Function logout(ByVal ProgNO As Integer, _
                      ByVal AppCode As String, _
                      ByVal SerialNumber As String, _
                      ByVal UserID As String, _
                      ByVal UserPass As String, _
                      ByVal UserName As String _
                      ) As Integer
    Function LCheck(ByVal ProgNO As Integer, _
                      ByVal AppCode As String, _
                      ByVal SerialNumber As String, _
                      ByVal UserID As String, _
                      ByVal UserPass As String, _
                      ByVal UserName As String _
                      ) As Integer
    Function GetLicenseDates(ByVal ProgNO As Integer, _
                      ByVal AppCode As String, _
                      ByVal SerialNumber As String, _
                      ByVal UserID As String, _
                      ByVal UserPass As String, _
                      ByVal UserName As String, _
                      ByRef lim_date As String, _
                      ByRef now_date As String, _
                      ByRef ModeFlag As Integer _
                      ) As Boolean
    Function getMd5Hash(ByVal input As String) As String
End Interface
