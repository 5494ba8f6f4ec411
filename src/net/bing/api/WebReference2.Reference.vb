' Declares the option and sort enumerations and the completion delegate that a search web service
' client exchanges with the service. Each enum is serializable and bound to one XML namespace, so
' XmlSerializer writes and reads its members by name within that namespace rather than as numbers.
' The delegate is the signature a handler must match to be called when an asynchronous search
' finishes.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace net.bing.api
    
    ''' <summary>
    ''' Because members serialize as their name text, renaming one changes what is sent and can make
    ''' replies fail to deserialize.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/LiveSearch/2008/03/Search")>  _
    Public Enum SearchOption
        
        DisableLocationDetection
        
        EnableHighlighting
    End Enum
    
    ''' <summary>
    ''' Each name must keep the exact spelling the service schema uses, since XML serialization
    ''' matches by name, not by numeric value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/LiveSearch/2008/03/Search")>  _
    Public Enum SourceType
        
        Spell
        
        Web
        
        Image
        
        RelatedSearch
        
        Phonebook
        
        Showtimes
        
        Weather
        
        Video
        
        Ad
        
        XRank
        
        InstantAnswer
        
        News
        
        QueryLocation
        
        MobileWeb
        
        Translation
    End Enum
    
    ''' <summary>
    ''' There is no Flags attribute here, so a request carries a single filter level rather than a
    ''' combination.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/LiveSearch/2008/03/Search")>  _
    Public Enum AdultOption
        
        Off
        
        Moderate
        
        Strict
    End Enum
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/LiveSearch/2008/03/Search")>  _
    Public Enum WebSearchOption
        
        DisableHostCollapsing
        
        DisableQueryAlterations
    End Enum
    
    ''' <summary>
    ''' Same member names as WebSearchOption but a separate type, so a value of one cannot stand in
    ''' for the other without conversion.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/LiveSearch/2008/03/Search")>  _
    Public Enum MobileWebSearchOption
        
        DisableHostCollapsing
        
        DisableQueryAlterations
    End Enum
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/LiveSearch/2008/03/Search")>  _
    Public Enum PhonebookSortOption
        
        ''' <summary>
        ''' Brackets let the Visual Basic keyword Default serve as a member name; it still
        ''' serializes as Default.
        ''' </summary>
        [Default]
        
        Relevance
        
        Distance
    End Enum
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/LiveSearch/2008/03/Search")>  _
    Public Enum NewsSortOption
        
        Relevance
        
        ''' <summary>
        ''' Brackets let the keyword Date serve as a member name; it still serializes as Date.
        ''' </summary>
        [Date]
    End Enum
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/LiveSearch/2008/03/Search")>  _
    Public Enum VideoSortOption
        
        Relevance
        
        [Date]
    End Enum
    
    ''' <summary>
    ''' The handler receives the completed call's arguments in e.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub SearchCompletedEventHandler(ByVal sender As Object, ByVal e As SearchCompletedEventArgs)
    
End Namespace
