''' <summary>
''' Holds the fixed values the worker shares: registry location, service and script names,
''' configuration element names, folder names, XML templates paired with XPath expressions for their
''' elements, page and form-field names, timing limits, defaults and three enums. Nothing here has
''' behaviour; other classes read these values, as LogUtil does with LOGSUBDIR, DELIM1 and LogLevel.
''' Every member is a Const or enum value, so it is compiled into each assembly that uses it, and
''' changing one means rebuilding those assemblies too.
''' </summary>
Public Class Constants
    ''' <summary>
    ''' Registry key path and a value name; the path carries no hive, so whichever code opens it
    ''' decides which hive is read.
    ''' </summary>
    Public Const CTMPREGKEY As String = "SOFTWARE\Obvezo\MsgPeerForPHP"
    Public Const CTMPHOMEREGKEY As String = "CTMPPHP_HOME"

    Public Const MSGPEERSERVICENAME As String = "CT Messaging Peer For PHP"
    Public Const SVCIDSCRIPTNAME As String = "SetServiceIdentity.vbs"
    Public Const MSGPEERCONFIG As String = "MsgPeerService.Config"

    ''' <summary>
    ''' Plain element names without slashes, unlike the XPath constants further down, which each
    ''' begin with //.
    ''' </summary>
    Public Const XMLWEBSITESTAG As String = "WebSites"
    Public Const XMLBASEURLTAG As String = "BaseURL"
    Public Const XMLLOGLEVELTAG As String = "LogLevel"
    Public Const XMLREQPULLTIMEOUTTAG As String = "ReqPullTimeout"
    Public Const XMLRESPPUSHTIMEOUTTAG As String = "RespPushTimeout"
    Public Const XMLUSERNAMETAG As String = "Username"
    Public Const XMLPASSWORDTAG As String = "Password"
    Public Const XMLALERTEMAILTAG As String = "AlertEmail"
    Public Const XMLPEERRETENTIONTAG As String = "PeerFileRetentionDays"
    Public Const XMLLOCALRETENTIONTAG As String = "LocalFileRetentionDays"

    ''' <summary>
    ''' Folder names within a web's folder; LogUtil.LogOutput places dated log folders at
    ''' [home]\[web]\log\[yyyymmdd]\ using LOGSUBDIR, so renaming it moves where new logs are
    ''' written.
    ''' </summary>
    Public Const REQSUBDIR As String = "req"
    Public Const REQACKSUBDIR As String = "reqack"
    Public Const REQTIMEOUTSUBDIR As String = "reqtimeout"
    Public Const REQDUPSUBDIR As String = "reqdup"
    Public Const LOGSUBDIR As String = "log"
    Public Const BINSUBDIR As String = "bin"

    ''' <summary>
    ''' Empty acknowledgement template; the four XPath constants below each select one of its empty
    ''' elements (Acks, Timeout, Uname, Pwd), so renaming an element here means changing the
    ''' matching XPath with it.
    ''' </summary>
    Public Const BASEREQACKXML As String = "<AckMsg><AuthHdr><Uname /><Pwd /></AuthHdr><Acks /><Timeout /></AckMsg>"
    Public Const REQACKXMLACKXPATH As String = "//AckMsg/Acks"
    Public Const REQACKXMLTIMEOUTXPATH As String = "//AckMsg/Timeout"
    Public Const REQACKXMLUNAMEXPATH As String = "//AckMsg/AuthHdr/Uname"
    Public Const REQACKXMLPWDXPATH As String = "//AckMsg/AuthHdr/Pwd"

    ''' <summary>
    ''' Field separator in every line LogUtil writes, giving date time|level|process id|thread
    ''' id|message; the same character separates the phrases in WEBTIMEDOUTMSGS.
    ''' </summary>
    Public Const DELIM1 As String = "|"

    Public Const RETREQPAGE As String = "CTRetrieveRequests.php"
    ''' <summary>
    ''' These paths begin with //, so each matches its element at any depth; unlike the
    ''' acknowledgement, purge and file-header paths, they have no template in this class.
    ''' </summary>
    Public Const REQXMLACKACKXPATH As String = "//ReqRet/AckAcks"
    Public Const REQXMLNEWREQXPATH As String = "//ReqRet/NewRequests"
    Public Const REQXMLERRSXPATH As String = "//ReqRet/Errs"
    Public Const REQXMLNEWREQTAG As String = "NewReq"
    Public Const REQXMLFNAMETAG As String = "FName"
    Public Const REQXMLCONTENTTAG As String = "Content"
    Public Const REQXMLREQIDXPATH As String = "//Req/ReqID"
    Public Const REQXMLSTATELESSXPATH As String = "//Req/Stateless"
    Public Const REQXMLSESSIONIDXPATH As String = "//Req/SessionID"
    Public Const REQXMLINSTXPATH As String = "//Req/Inst"
    Public Const REQXMLAPPXPATH As String = "//Req/App"
    Public Const REQXMLROUTINEXPATH As String = "//Req/Rtn"
    Public Const REQXMLINARGSXPATH As String = "//Req/InArgs"
    Public Const REQXMLINARGTAG As String = "InArg"

    Public Const RESPXMLUNAMEXPATH As String = "//Resp/AuthHdr/Uname"
    Public Const RESPXMLPWDXPATH As String = "//Resp/AuthHdr/Pwd"

    Public Const XMLFILEEXT As String = ".xml"
    Public Const TXTFILEEXT As String = ".txt"
    Public Const REQACKSFORMFIELDNAME As String = "acks"
    Public Const PUSHRESPPAGE As String = "CTAcceptResponse.php"
    Public Const RESPTEXTFORMFIELDNAME As String = "resp"
    Public Const PUSHINSTFILERETXPATH As String = "//RetStruct/Ret"
    Public Const PUSHINSTFILEERRSXPATH As String = "//RetStruct/Errs"
    Public Const POSTRESPRETXPATH As String = "//AcRespRet/Ret"
    Public Const POSTRESPERRSXPATH As String = "//AcRespRet/Errs"
    Public Const RESPSUBDIR As String = "resp"
    Public Const REQARCHSUBDIR As String = "reqarch"
    Public Const REQERRSUBDIR As String = "reqerr"
    Public Const RESPARCHSUBDIR As String = "resparch"
    Public Const RESPTIMEOUTSUBDIR As String = "resptimeout"
    Public Const RESPXMLRETTAG As String = "Ret"

    Public Const MAXREQPROCESSHOURS As Integer = 24
    Public Const MAXCLOCKDRIFTSECONDS As Integer = 3600
    Public Const REQTIMEOUTGRACEPERIODSECONDS As Integer = 3600
    Public Const SLEEPMILLSBETWEENFAILEDRESPPOSTS As Integer = 2000
    Public Const WRITERESPFILETIMEOUTSECS As Integer = 60
    Public Const POSTRESPMETHODDURATIONSECS As Integer = 600
    Public Const ASSUMEDCOMMERRMSG As String = "The response processing has appeared to have suffered a communications error"

    Public Const PURGEFILESPAGE As String = "CTPurgeFiles.php"
    ''' <summary>
    ''' Purge template whose Days, Uname and Pwd elements are exactly what the three PURGEXML XPath
    ''' constants select; the template and the paths must change together.
    ''' </summary>
    Public Const BASEPURGEFILESXML As String = "<Purge><AuthHdr><Uname /><Pwd /></AuthHdr><Days /></Purge>"
    Public Const PURGEXMLDAYSXPATH As String = "//Purge/Days"
    Public Const PURGEXMLUNAMEXPATH As String = "//Purge/AuthHdr/Uname"
    Public Const PURGEXMLPWDXPATH As String = "//Purge/AuthHdr/Pwd"
    Public Const PURGEREQTIMEOUT As Integer = 7200
    Public Const PURGEFILESFORMFIELDNAME As String = "purge"

    Public Const PURGEREQRETXPATH As String = "//PurgeRet/Ret"
    Public Const PURGEREQERRSXPATH As String = "//PurgeRet/Errs"
    Public Const REMOTEPURGEJOBSLEEPINTERVAL As Integer = 21600000
    Public Const LOCALPURGEJOBSLEEPINTERVAL As Integer = 21600000
    Public Const DEFAULTPEERRETDAYS As Integer = 5
    Public Const DEFAULTLOCALRETDAYS As Integer = 5

    Public Const DEFAULTREQPULLTIMEOUT As Integer = 60
    Public Const DEFAULTRESPPUSHTIMEOUT As Integer = 60
    Public Const DEFAULTBASEURL As String = "http://localhost"
    Public Const DEFAULTCONFIGUNAME As String = "obvezo"
    Public Const DEFAULTCONFIGPWD As String = "YOUR_DEFAULT_PASSWORD"

    Public Const LOCALPHPCONFIGDIR As String = "PeerConfig"
    Public Const BASEREMOTEFILESDIR As String = "BaseRemoteFiles"
    Public Const MPCONFIGFILENAME As String = "CTMPConfig.php"
    Public Const PEEREMAILSETTINGNAME As String = "adminmailrecip"
    Public Const PEERUSERNAMESETTINGNAME As String = "username"
    Public Const PEERPASSWORDSETTINGNAME As String = "password"
    Public Const PEERINSTALLPAGE As String = "CTInstall.php"
    ''' <summary>
    ''' File header template; its only inner element, FileName, is the one FILEHDRFILENAMEXPATH
    ''' selects.
    ''' </summary>
    Public Const BASEINSTALLFILEHDRXML As String = "<FileHdr><FileName /></FileHdr>"
    Public Const FILEHDRFILENAMEXPATH As String = "//FileHdr/FileName"
    Public Const FILEHDRLENGTH As Integer = 255
    Public Const INSTALLVALFILENAME As String = "VALIDATION"
    ''' <summary>
    ''' Several phrases held as one |-separated string, so it has to be split before any single
    ''' phrase can be compared.
    ''' </summary>
    Public Const WEBTIMEDOUTMSGS As String = "timed out|time out|timeout|timed-out|timeout|underlying connection|name could not be resolved"

    Public Const MINREQRETRTIMEOUTSECONDS As Integer = 20
    Public Const REQRETRTIMEOUTALLOTMENT As Integer = 15

    Public Enum MessageProcessingErrors
        AssumedCommErr = 15001
    End Enum

    ''' <summary>
    ''' A web's LogLevel setting; LogUtil writes 1 to 4 as Error, Warn, Info and Verbose.
    ''' </summary>
    Public Enum LogLevel
        ''' <summary>
        ''' Higher numbers are more verbose: LogUtil writes a message when its level is at or below
        ''' the web's configured level, so 1 passes only errors and 4 passes everything.
        ''' </summary>
        Errors = 1
        Warnings = 2
        Info = 3
        DetailedDebug = 4
    End Enum

    ''' <summary>
    ''' The codes with which the routine host refuses a session in ObtainSession.
    ''' </summary>
    Public Enum ObtainSessionRejectReason
        BlankInstance = 1
        BlankApplication = 2
        UnknownInstance = 3
    End Enum

End Class
