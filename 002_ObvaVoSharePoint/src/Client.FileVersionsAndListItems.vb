Imports Microsoft.SharePoint.Client

Partial Public Class Client

    ''' <summary>
    ''' Loads the version history of the item's file in one round trip. A missing list, item or
    ''' file returns Nothing with exception set.
    ''' </summary>
    Private Shared Function GetFileVersions(ByVal ClientContext As ClientContext, ByVal List As String,
                                            ByVal ID As Integer, ByRef exception As System.Exception) As FileVersionCollection
        Try
            Dim oFile As File = ClientContext.Web.Lists.GetByTitle(List).GetItemById(ID).File
            Dim oVersions As FileVersionCollection = oFile.Versions
            ClientContext.Load(oFile)
            ClientContext.Load(oVersions)
            ClientContext.ExecuteQuery()
            Return oVersions
        Catch ex As System.Exception
            exception = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the CAML query on the list, given by title or by its GUID. Fields, when given, become
    ''' the query's ViewFields; Nothing returns every field. A Nothing query returns the items of the
    ''' list's root folder.
    ''' </summary>
    Private Shared Function GetListItems(ByVal ClientContext As ClientContext, ByVal List As String,
                                         ByVal Fields() As String, ByVal Query As CamlQuery,
                                         ByRef exception As Exception) As ListItemCollection
        Try
            Dim oList As List
            If mbIsGuid(List) Then
                oList = ClientContext.Web.Lists.GetById(New Guid(List))
            Else
                oList = ClientContext.Web.Lists.GetByTitle(List)
            End If
            Dim oQuery As New CamlQuery
            If Not Query Is Nothing Then oQuery.ViewXml = Query.ViewXml
            If Not Fields Is Nothing Then
                Dim xView As XElement = If(String.IsNullOrEmpty(oQuery.ViewXml), New XElement("View"), XElement.Parse(oQuery.ViewXml))
                xView.Elements("ViewFields").Remove()
                xView.Add(New XElement("ViewFields", From f In Fields Select New XElement("FieldRef", New XAttribute("Name", f))))
                oQuery.ViewXml = xView.ToString()
            End If
            Dim oItems As ListItemCollection = oList.GetItems(oQuery)
            ClientContext.Load(oList)
            ClientContext.Load(oItems)
            ClientContext.ExecuteQuery()
            Return oItems
        Catch ex As Exception
            exception = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Without a query the item with the given ID; with a query its first match, or Nothing when
    ''' nothing matches.
    ''' </summary>
    Private Shared Function GetListItem(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer,
                                        ByVal Query As CamlQuery, ByRef exception As Exception) As ListItem
        Try
            If Query Is Nothing Then
                Dim oItem As ListItem = ClientContext.Web.Lists.GetByTitle(List).GetItemById(ID)
                ClientContext.Load(oItem)
                ClientContext.ExecuteQuery()
                Return oItem
            End If
            Dim oItems As ListItemCollection = GetListItems(ClientContext, List, Nothing, Query, exception)
            If oItems Is Nothing Then Return Nothing
            Return oItems.FirstOrDefault()
        Catch ex As Exception
            exception = ex
            Return Nothing
        End Try
    End Function

End Class
