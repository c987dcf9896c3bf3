''' <summary>
''' Declares one contract for licence sessions and related checks. Most members take the same
''' program number, application code, serial number and user credentials, and return an Integer or
''' Boolean status. Extra results come back through ByRef arguments. Implementers define what each
''' status value means, and nothing here fixes an order of calls.
''' </summary>
Public Interface IGardeniaLicense
    Function login(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String, ByVal MsgFlag As Integer) As Integer

    ''' <summary>
    ''' Differs from login only by UserPcno, which is ByRef so the implementation can write a value
    ''' back to the caller.
    ''' </summary>
    Function login1(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, ByVal UserID As String,
        ByVal UserPass As String, ByVal UserName As String, ByRef UserPcno As String, ByVal MsgFlag As Integer) As Integer

    ''' <summary>
    ''' Has exactly the same parameters as login1, so callers choose between the two by name alone.
    ''' </summary>
    Function login2(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, ByVal UserID As String,
        ByVal UserPass As String, ByVal UserName As String, ByRef UserPcno As String, ByVal MsgFlag As Integer) As Integer

    '　機能：ログアウト
    Function logout(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String) As Integer

    Function LCheck(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String) As Integer

    '機能：有効期限を調べる
    Function CheckDateLimit(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String, ByRef lim_date As String, ByRef now_date As String, ByRef ModeFlag As Integer) As Boolean

    Function IsLocked(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, ByVal UserID As String,
        ByVal UserPass As String, ByVal UserName As String) As Boolean

  Function Avoid(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String) As Boolean

        ''' <summary>
        ''' diff, now_time and ModeFlag are all ByRef, so the Boolean result comes with outputs the
        ''' caller reads afterwards.
        ''' </summary>
        Function CheckTimeDifference(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String,
        ByRef diff As Long, ByRef now_time As String, ByRef ModeFlag As Integer) As Boolean

     Function getMd5Hash(ByVal input As String) As String

    ''' <summary>
    ''' Both strings are ByRef, so message text comes back alongside the Integer status.
    ''' </summary>
    Function Get_Nic(ByRef retMsg As String, ByRef NicMsg As String) As Integer

    Function Check_Net(ByVal mode As Integer, ByRef retMsg As String) As Integer
End Interface
