Imports QuasaDex.Provider
Imports System.Web
Imports System.Collections.Specialized

Namespace Functions
    ''' <summary>
    ''' Turns posted form values into key and value pairs.
    ''' </summary>
    Public Class FormPosts

#Region " Public Structures "
        ' ##################################################################################
        Public Structure structValuePairs
            ''' <summary>
            ''' Backing field for Key. A structure is a value type, so reading an entry from the
            ''' returned list gives a copy, and changing that copy leaves the list entry unchanged.
            ''' </summary>
            Private _Key As String
            Public Property Key() As String
                Get
                    Return _Key
                End Get
                Set(ByVal Value As String)
                    _Key = Value
                End Set
            End Property
            ''' <summary>
            ''' Backing field for Value. Like Key, it is held per copy of the structure.
            ''' </summary>
            Private _Value As String
            Public Property Value() As String
                Get
                    Return _Value
                End Get
                Set(ByVal Value As String)
                    _Value = Value
                End Set
            End Property
        End Structure
        ' ##################################################################################
#End Region

#Region " Constructors "
        ' ##################################################################################
        Public Sub New()
            ' Only base initialisation runs. The class keeps no fields, so one instance can serve
            ' any number of calls.
            MyBase.New()
        End Sub
        ' ##################################################################################
#End Region

#Region " Public Methods "
        ' ##################################################################################
        Public Function PostToList(ByVal MyForm As NameValueCollection) As List(Of structValuePairs)
            ' A new list is built on each call. An empty form gives an empty list, not Nothing.
            ' MyForm must not be Nothing, because reading its Keys would then throw.
            Dim tReturn As New List(Of structValuePairs)
            ' Keys come in collection order. A key posted several times appears once, with its
            ' values joined by commas.
            For Each sPost As String In MyForm.Keys
                ' Value is whatever Item returns for the key, so an entry holding Nothing in the
                ' collection gives a pair whose Value is Nothing.
                tReturn.Add(New structValuePairs With {.Key = sPost, .Value = MyForm.Item(sPost)})
            Next
            ' The caller owns this list. Each value string was read during the loop, so later
            ' changes to MyForm do not alter the pairs.
            Return tReturn
        End Function
        ' ##################################################################################
#End Region

    End Class
End Namespace
