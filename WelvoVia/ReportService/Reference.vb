Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ReportService
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053")>  _
    Public Enum ReturnStatus
        
        '''<remarks/>
        Success = 0
        
        '''<remarks/>
        [Exception] = 1
        
        '''<remarks/>
        ErrorValidatingUser = 2
        
        '''<remarks/>
        SerialNumberNotFound = 3
        
        '''<remarks/>
        SerialNumberExpired = 4
        
        '''<remarks/>
        Unknown = 5
        ''' <summary>
        ''' Error is bracketed because it is a Visual Basic keyword. XmlSerializer writes and reads
        ''' this enum by member name, not by number, so renaming Error or SerialNumberError changes
        ''' the text exchanged with the service. The numbers matter only for casts inside the
        ''' program; for example, CInt(ReturnStatus.[Error]) gives 6.
        ''' </summary>
        [Error] = 6
        ''' <summary>
        ''' As the last member, this sets the top of the defined values, which run without gaps from
        ''' Success = 0. So [Enum].IsDefined(GetType(ReturnStatus), n) is True for each n from 0
        ''' through 7 and False for 8.
        ''' </summary>
        SerialNumberError = 7
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub UploadHTMLCompletedEventHandler(ByVal sender As Object, ByVal e As UploadHTMLCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub ValidateUserCompletedEventHandler(ByVal sender As Object, ByVal e As ValidateUserCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub UserExistsCompletedEventHandler(ByVal sender As Object, ByVal e As UserExistsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub GetCategoriesByAccountIdCompletedEventHandler(ByVal sender As Object, ByVal e As GetCategoriesByAccountIdCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub GetAccountUsersCompletedEventHandler(ByVal sender As Object, ByVal e As GetAccountUsersCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub GetSNExpirationDateCompletedEventHandler(ByVal sender As Object, ByVal e As GetSNExpirationDateCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub IsUserActiveCompletedEventHandler(ByVal sender As Object, ByVal e As IsUserActiveCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub GetNumberOfLicensesCompletedEventHandler(ByVal sender As Object, ByVal e As GetNumberOfLicensesCompletedEventArgs)
    
End Namespace
