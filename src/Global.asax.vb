Imports System.Web
Imports System.Web.Caching
Imports System.Web.SessionState

''' <summary>
''' Tracks each user in the ASP.NET application cache with a one-minute sliding expiry, so an entry
''' stays alive only while it keeps being touched. InsertSessionCacheItem adds the entry and
''' registers SessionEnded as its removal callback. RemoveSessionCacheItem drops it early. Both
''' first check GetSessionCacheItem, which reports a missing entry as "". All three build the key
''' the same way: "SessionTimeOut" followed by the user ID. The remaining application and session
''' event handlers are empty.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' This is the sliding-expiration window in minutes. The entry is dropped after this much time
    ''' passes without it being accessed.
    ''' </summary>
    Dim mnSessionMinutes As Integer = 1
    ''' <summary>
    ''' This is the key prefix. The full key is the prefix plus the user ID, so user "U1" maps to
    ''' "SessionTimeOut" followed by "U1".
    ''' </summary>
    Dim msSessionCacheName As String = "SessionTimeOut"
    Sub InsertSessionCacheItem(ByVal sUserID As String)
        'http://msdn.microsoft.com/en-us/library/e1f13641(v=vs.80).aspx

        Try
            ' Inserting again for a user who already has an entry is skipped, so the existing
            ' entry and its callback are kept.
            If GetSessionCacheItem(sUserID) <> "" Then
                Exit Sub
            End If
            ' SessionEnded fires when the cache drops the entry, whether it expired or was removed
            ' by RemoveSessionCacheItem.
            Dim onRemove As New CacheItemRemovedCallback(AddressOf SessionEnded)
            ' DateTime.MaxValue turns off absolute expiry, so only the sliding window decides when
            ' the entry goes.
            HttpContext.Current.Cache.Insert(
              Key:=msSessionCacheName & sUserID,
              value:=sUserID,
              dependencies:=Nothing,
              absoluteExpiration:=DateTime.MaxValue,
              slidingExpiration:=TimeSpan.FromMinutes(mnSessionMinutes),
              priority:=CacheItemPriority.High,
              onRemoveCallback:=onRemove)

            '*** Cache count for testing purposes
            Dim nCacheCnt As Integer = HttpContext.Current.Cache.Count
            '*** End of cache test counter

        Catch ex As System.Exception
            ' Any insert failure is reported by writing its message into the current response.
            Response.Write(ex.Message)
        End Try

    End Sub

    Sub RemoveSessionCacheItem(ByVal sUserID As String)
        Try
            ' Remove is called only when an entry exists.
            If GetSessionCacheItem(sUserID) = "" Then
                Exit Sub
            End If

            HttpContext.Current.Cache.Remove(msSessionCacheName & sUserID)
        Catch ex As System.Exception
            Response.Write(ex.Message)
        End Try
    End Sub


    Function GetSessionCacheItem(ByVal sUserID As String) As String
        Dim sCacheItem As String = ""
        Try
            ' A missing key yields Nothing. Because Cache returns Object, the value is converted
            ' to String implicitly.
            sCacheItem = HttpContext.Current.Cache(msSessionCacheName & sUserID)
            If sCacheItem Is Nothing Then
                ' Nothing is normalized to "" because callers treat "" as meaning no entry.
                sCacheItem = ""
            End If
        Catch ex As System.Exception
        End Try
        ' If the lookup threw, the exception is swallowed and "" is returned, the same as for a
        ' missing entry.
        Return sCacheItem
    End Function

    'A simple callback function
    Sub SessionEnded(ByVal key As String, ByVal val As Object, ByVal r As CacheItemRemovedReason)
        Dim sUserId As String = ""
        Dim sSessionVar As String = ""
        Try
            ' If reading Session("Test") fails, the exception message is stored in sSessionVar
            ' instead.
            sSessionVar = Session("Test").ToString
        Catch ex As Exception
            sSessionVar = ex.Message
        End Try

        Try
            ' val is the value stored at insert time, which is the user ID.
            sUserId = val
        Catch ex As Exception

        End Try
    End Sub

    Sub Application_Start(sender As Object, e As EventArgs)
        ' Fires when the application is started
    End Sub

    Sub Session_Start(sender As Object, e As EventArgs)
        ' Fires when the session is started
    End Sub

    Sub Application_BeginRequest(sender As Object, e As EventArgs)
        ' Fires at the beginning of each request
    End Sub

    Sub Application_AuthenticateRequest(sender As Object, e As EventArgs)
        ' Fires upon attempting to authenticate the use
    End Sub

    Sub Application_Error(sender As Object, e As EventArgs)
        ' Fires when an error occurs
    End Sub

    Sub Session_End(sender As Object, e As EventArgs)
        ' Fires when the session ends
    End Sub

    Sub Application_End(sender As Object, e As EventArgs)
        ' Fires when the application ends
    End Sub

End Class
