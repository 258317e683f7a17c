Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("BelneVo.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Microsoft_Exchange_WebServices() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Microsoft_Exchange_WebServices", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to <?xml version="1.0" encoding="utf-8"?>
        '''<doc>
        '''<members> 
        '''<member name="T:Microsoft.Exchange.WebServices.Data.AccountData">
        '''      <summary>
        '''        Provides data for the AutodiscoverDirectInvokeSucceeded and AutodiscoverDirectInvokeFailed event.
        '''      </summary>
        '''    </member>
        '''<member name="P:Microsoft.Exchange.WebServices.Data.AccountData.Account">
        '''      <summary>
        '''        Gets the account of the event.
        '''      </summary>
        '''    </member>
        '''<member name="T:Microsoft.Exchange.WebServices.Data.AdditionalAttributeEnum">
        '''      <summary>
        '''        Implements basic functionality for Exchange additional Attr [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property Microsoft_Exchange_WebServices1() As String
            Get
                Return ResourceManager.GetString("Microsoft_Exchange_WebServices1", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
