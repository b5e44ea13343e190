Imports System.Collections.ObjectModel

''' <summary>
''' View model for a window listing cached Git credentials. It exposes the application-wide
''' credentials provider and a bindable selection, and removes one cached entry by URL on request.
''' </summary>
Public Class GitCredentialsListWindowViewModel : Inherits ViewModel

    Private _SelectedCredentials As New Collection(Of String)

    Public Sub New()

    End Sub

#Region "properties"

    Public ReadOnly Property CredentialsProvider As GitCredentialsProvider
        Get
            Return My.Application.CredentialsProvider
        End Get
    End Property

    Public Property SelectedCredentials As Collection(Of String)
        Get
            Return Me._SelectedCredentials
        End Get
        Set(value As Collection(Of String))
            Me.SetField(Me._SelectedCredentials, value, "SelectedCredentials")
        End Set
    End Property

#End Region ' properties

#Region "functions"

    ''' <summary>
    ''' Removes the cached credentials for the url; calls CredentialsProvider.RemoveAsync(url)
    ''' </summary>
    Friend Sub RemoveCachedCredentials(url As String)
        ' RemoveAsync is started without being awaited, so this returns before removal finishes.
        ' Nothing happens when the provider is Nothing.
        CredentialsProvider?.RemoveAsync(url)
    End Sub

#End Region ' functions

End Class
