''' <summary>
''' Holds the program's settings as public fields with no methods, constructor logic or validation,
''' so any code holding an instance reads and writes each value directly. The Serializable attribute
''' lets a runtime formatter persist or copy the whole set at once. The fields fall into paired
''' subject and message strings, Boolean switches, and numbered groups of connection details that
''' each carry their own active flag.
''' </summary>
<Serializable(), AttributeUsage(AttributeTargets.All)> _
Public NotInheritable Class config
    Public Repusername As String
    Public MailServerName As String
    Public mailfrom As String
    Public SMTPAuthenticate As Boolean
    Public SMTPUsername As String
    Public SMTPPassword As String
    Public SysCurrency As String
    Public rejectsubject As String
    Public rejectmessage As String
    Public acceptsubject As String
    Public acceptmessage As String
    Public reviewsubject As String
    Public reviewmessage As String
    Public proposalupdsubject As String
    Public proposalupdmessage As String
    Public closesubject As String
    Public closemessage As String
    Public newrfcsubject As String
    Public newrfcmessage As String
    Public mgrsubject As String
    Public mgrmessage As String
    Public acceptirsubject As String
    Public acceptirmessage As String
    Public rejectirsubject As String
    Public rejectirmessage As String
    Public updateirsubject As String
    Public updateirmessage As String
    Public closeirsubject As String
    Public closeirmessage As String
    Public receiveirsubject As String
    Public receiveirmessage As String
    Public reviewirsubject As String
    Public reviewirmessage As String
    Public kbredirectsubject As String
    Public kbredirectmessage As String
    Public phpsite As String
    Public UpdateWSUS As Boolean
    Public UpdateNSM As Boolean
    Public UpdateSIM As Boolean
    Public UpdateNSS As Boolean
    Public UpdateADU As Boolean
    Public UpdateADC As Boolean
    Public RunScripts As Boolean
    Public selectedsystem As Integer
    Public ServicesString As String
    ''' <summary>
    ''' Staffmember is the only field given an explicit initial value. Every other field starts at
    ''' its type default until assigned: Nothing for strings, False for Booleans and 0 for
    ''' selectedsystem.
    ''' </summary>
    Public Staffmember As Boolean = False
    ''' <summary>
    ''' In a Visual Basic declaration list, the trailing As clause applies to every name before it,
    ''' so all four of these names are strings.
    ''' </summary>
    Public aduser1, aduser2, aduser3, aduser4 As String
    Public aduactive1, aduactive2, aduactive3, aduactive4 As Boolean
    Public adcactive1, adcactive2, adcactive3, adcactive4 As Boolean
    Public adcomputer1, adcomputer2, adcomputer3, adcomputer4 As String
    ''' <summary>
    ''' Fields ending in the same digit form one group of five strings, and the Boolean on the next
    ''' line is that group's active flag. This gives three NSM groups, two IM, two WSUS and three
    ''' NSS.
    ''' </summary>
    Public NSMdatabase1, NSMusername1, NSMpassword1, NSMserver1, NSMlocation1 As String
    Public NSMactive1 As Boolean
    Public NSMdatabase2, NSMusername2, NSMpassword2, NSMserver2, NSMlocation2 As String
    Public NSMactive2 As Boolean
    Public NSMdatabase3, NSMusername3, NSMpassword3, NSMserver3, NSMlocation3 As String
    Public NSMactive3 As Boolean
    Public IMdatabase1, IMusername1, IMpassword1, IMserver1, IMlocation1 As String
    Public IMactive1 As Boolean
    Public IMdatabase2, IMusername2, IMpassword2, IMserver2, IMlocation2 As String
    Public IMactive2 As Boolean
    Public WSUSdatabase1, WSUSusername1, WSUSpassword1, WSUSserver1, WSUSlocation1 As String
    Public WSUSactive1 As Boolean
    Public WSUSdatabase2, WSUSusername2, WSUSpassword2, WSUSserver2, WSUSlocation2 As String
    Public WSUSactive2 As Boolean
    Public NSSdatabase1, NSSusername1, NSSpassword1, NSSserver1, NSSlocation1 As String
    Public NSSactive1 As Boolean
    Public NSSdatabase2, NSSusername2, NSSpassword2, NSSserver2, NSSlocation2 As String
    Public NSSactive2 As Boolean
    Public NSSdatabase3, NSSusername3, NSSpassword3, NSSserver3, NSSlocation3 As String
    Public NSSactive3 As Boolean
    ''' <summary>
    ''' As above, the single As String clause types all four names.
    ''' </summary>
    Public MyConString, MyConString2, MyServerType, FieldSeparator As String

End Class
