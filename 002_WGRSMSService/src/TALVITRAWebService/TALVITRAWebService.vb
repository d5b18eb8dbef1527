' Defines the types that callers of the TALVITRAWebService proxy use for XML exchange and for
' asynchronous completion callbacks. The enum is an XML-serializable set of file-extension values.
' Each delegate is the handler signature for a Completed event of one asynchronous operation,
' named after that operation. A handler gets the sender and an event-args object: most get an
' operation-specific CompletedEventArgs type, while DownloadFile and SetDiagnosticData get plain
' AsyncCompletedEventArgs, which carries error, cancellation and user state but no result.
' Changing a delegate's argument type breaks every handler already attached to that event.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace TALVITRAWebService
    
    ''' <summary>
    ''' XmlTypeAttribute puts the enum in the service's XML namespace, and since no member has an
    ''' XmlEnum override, XmlSerializer writes each value as its member name, so FileExtensions.jpg
    ''' goes on the wire as the text "jpg" and is read back the same way. Renaming a member
    ''' therefore changes the text sent to and expected from the service, while reordering changes
    ''' only the numeric values used in code. An incoming string that matches no member name makes
    ''' deserialization fail.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.832"),  _
     System.Serializable(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://JalviNix/TALVITRAWebService/")>  _
    Public Enum FileExtensions
        
        '''<remarks/>
        htm
        
        '''<remarks/>
        html
        
        '''<remarks/>
        asp
        
        '''<remarks/>
        aspx
        
        '''<remarks/>
        jpg
        
        '''<remarks/>
        gif
        
        '''<remarks/>
        dll
        
        '''<remarks/>
        exe
        
        '''<remarks/>
        all
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub BrowseCompletedEventHandler(ByVal sender As Object, ByVal e As BrowseCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub DeleteCommandCompletedEventHandler(ByVal sender As Object, ByVal e As DeleteCommandCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub DownloadFileCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub GetActiveSiteIDListCompletedEventHandler(ByVal sender As Object, ByVal e As GetActiveSiteIDListCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub GetCommandCompletedEventHandler(ByVal sender As Object, ByVal e As GetCommandCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub GetSMSCommandCompletedEventHandler(ByVal sender As Object, ByVal e As GetSMSCommandCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub IsServerBusyCompletedEventHandler(ByVal sender As Object, ByVal e As IsServerBusyCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub LogFilesCompletedEventHandler(ByVal sender As Object, ByVal e As LogFilesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub RequestSiteDataCompletedEventHandler(ByVal sender As Object, ByVal e As RequestSiteDataCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub RequestSiteDataForSiteIDCompletedEventHandler(ByVal sender As Object, ByVal e As RequestSiteDataForSiteIDCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub RequestSiteData_NodeStatusCompletedEventHandler(ByVal sender As Object, ByVal e As RequestSiteData_NodeStatusCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub ResetDatabaseCompletedEventHandler(ByVal sender As Object, ByVal e As ResetDatabaseCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetAlarmStatusCompletedEventHandler(ByVal sender As Object, ByVal e As SetAlarmStatusCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetCPUStatusCompletedEventHandler(ByVal sender As Object, ByVal e As SetCPUStatusCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetDiagnosticData1CompletedEventHandler(ByVal sender As Object, ByVal e As SetDiagnosticData1CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetDiagnosticData3CompletedEventHandler(ByVal sender As Object, ByVal e As SetDiagnosticData3CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetDiagnosticDataCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetNodeData1CompletedEventHandler(ByVal sender As Object, ByVal e As SetNodeData1CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetNodeData3CompletedEventHandler(ByVal sender As Object, ByVal e As SetNodeData3CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetNodeDataCompletedEventHandler(ByVal sender As Object, ByVal e As SetNodeDataCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetNodeSettings1CompletedEventHandler(ByVal sender As Object, ByVal e As SetNodeSettings1CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetNodeSettings3CompletedEventHandler(ByVal sender As Object, ByVal e As SetNodeSettings3CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetNodeSettings4CompletedEventHandler(ByVal sender As Object, ByVal e As SetNodeSettings4CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetNodeSettingsCompletedEventHandler(ByVal sender As Object, ByVal e As SetNodeSettingsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetNodeStatus1CompletedEventHandler(ByVal sender As Object, ByVal e As SetNodeStatus1CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetNodeStatus2CompletedEventHandler(ByVal sender As Object, ByVal e As SetNodeStatus2CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetNodeStatus3CompletedEventHandler(ByVal sender As Object, ByVal e As SetNodeStatus3CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetNodeStatusCompletedEventHandler(ByVal sender As Object, ByVal e As SetNodeStatusCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetSMSRecipientsCompletedEventHandler(ByVal sender As Object, ByVal e As SetSMSRecipientsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetServiceStatusCompletedEventHandler(ByVal sender As Object, ByVal e As SetServiceStatusCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub SetSiteSettingsCompletedEventHandler(ByVal sender As Object, ByVal e As SetSiteSettingsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub UpdateCommandCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateCommandCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub UpdateSMSCommandCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateSMSCommandCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub UploadFileCompletedEventHandler(ByVal sender As Object, ByVal e As UploadFileCompletedEventArgs)
    
End Namespace
