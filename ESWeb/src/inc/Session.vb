Namespace inc

    '连接会话信息
    <Serializable()> Public Structure connInfo
        ''Database server name
        Public Server As String
        ''Database name
        Public DBName As String
        ''User logon id
        Public UserId As Long
        ''User logon name
        Public UserName As String
        ''user logon's connection id
        Public ConnId As String
        Public UserLoginName As String
        Public connCount As Integer
        Public addLogOnLogout As Boolean

        Public User As ESSa.User
        Public AcctDay As Integer
        Public HasWorkFlow As Boolean
        Public workByReplacer As Boolean
        Public replacerId As Long
        Public replacerName As String
    End Structure

    ''' <summary>
    ''' Copies of this structure share the arrays and the ArrayList, so changing their contents
    ''' through one copy shows up in every other copy.
    ''' </summary>
    <Serializable()> Public Structure bookData
        Public TpXml As Byte()
        Public RcXml As Byte()
        Public LockArea As Byte()
        Public InputVars As String
        ''' <summary>
        ''' Every item added to ArrV must be serializable, or serializing bookData fails.
        ''' </summary>
        Public ArrV As ArrayList
        ''RowColIds need check in，for open case from work flow tasks
        Public RcIdNeedCheckIn As String
        ''Work Item ids need check in，for open case from work flow tasks
        Public WiIdNeedCheckIn As String
        ''RowCol id need clear Id，for Copy

        Public RcIdNeedClearId As String
        ''Is it a new case,if case is new,when apply rules, changes don't triger rules applying
        Public IsNewCase As Boolean
        ''The fields which were changed by outter data
        Public fldLstAtAppRules As String
        ''printProp
        Public printProp As Byte()
    End Structure

    <Serializable> _
    Public Structure styleInfo
        Public Server_style As String
        Public DBName_style As String
        Public thBgColor As String
        Public thbgFontColor As String
        Public thbgFontName As String
        Public thbgFontSize As String
        Public theight As String
        ''' <summary>
        ''' These set flags are Integer, while the H-prefixed flags below are String, so moving
        ''' values between them needs conversion.
        ''' </summary>
        Public setBold As Integer
        Public setItalic As Integer
        Public setOverline As Integer
        Public setUnderline As Integer
        Public setStrikeout As Integer
        Public setClrj As Integer
        Public HbgColor As String
        Public HbgFontColor As String
        Public HbgFontName As String
        Public HbgFontSize As String
        Public Htheight As String
        Public setHBold As String
        Public setHItalic As String
        Public setHOverline As String
        Public setHUnderline As String
        Public setHStrikeout As String
        Public setHClrj As String
        Public setHWeight As String
        Public thselBgColor As String
        Public thoverColor As String
        Public thoutColor As String
        Public turnColor1 As String
        Public turnColor2 As String
        Public turnflag As String
        Public pageSize As String
    End Structure

    ''' <summary>
    ''' Members from separate groups reuse the same numbers, so a value alone never tells which
    ''' group it came from.
    ''' </summary>
    Public Enum esKeyNameForGet
        esById = 1
        '''<summary>按名字取，名字是唯一的，即Id是唯一的</summary>
        esByName = 2
        ''' <summary>
        ''' esByNo, esByPattern and esByLogin all equal 3, so they cannot be told apart once stored
        ''' or compared.
        ''' </summary>
        esByNo = 3
        esByRt = 4
        esByPattern = 3
        esByLogin = 3

        esByRepName = 5

        '''<summary>可写</summary>
        esACWrite = 1
        esACRead = 2
        esACCreate = 3
        esACDesign = 4
        esACTabRead = 5
        esACTabWrite = 6
        esACTabMap = 7

        '得到来源\目标
        esGiveTo = 1
        esGetFrom = 2
    End Enum

End Namespace
