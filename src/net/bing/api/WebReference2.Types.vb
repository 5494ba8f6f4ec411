Option Strict Off
Option Explicit On

Imports System
Imports System.Xml.Serialization

Namespace net.bing.api

    ''' <summary>
    ''' The reply of the web reference's Search call: the version, the query as sent and the web
    ''' results, with the members that BingSearch.StoreResponse reads.
    ''' </summary>
    <System.SerializableAttribute(),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/LiveSearch/2008/03/Search")>
    Public Class SearchResponse
        Public Version As String
        Public Query As Query
        Public Web As WebResponse
    End Class

    <System.SerializableAttribute(),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/LiveSearch/2008/03/Search")>
    Public Class Query
        Public SearchTerms As String
    End Class

    ''' <summary>
    ''' One page of web results. Offset is zero-based; Total is the engine's match estimate.
    ''' </summary>
    <System.SerializableAttribute(),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/LiveSearch/2008/03/Search/Web")>
    Public Class WebResponse
        Public Total As UInteger
        Public Offset As UInteger
        Public Results() As WebResult
    End Class

    <System.SerializableAttribute(),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/LiveSearch/2008/03/Search/Web")>
    Public Class WebResult
        Public Title As String
        Public Description As String
        Public Url As String
        Public DateTime As String
    End Class

    ''' <summary>
    ''' Handed to SearchCompletedEventHandler when an asynchronous search finishes.
    ''' </summary>
    Public Class SearchCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private ReadOnly objResults() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            objResults = results
        End Sub

        Public ReadOnly Property Result() As SearchResponse
            Get
                RaiseExceptionIfNecessary()
                Return CType(objResults(0), SearchResponse)
            End Get
        End Property
    End Class

End Namespace
