Imports Microsoft.Identity.Client
Imports System.IO
''' <summary>
''' A helper class to store the token in serialized form inside an encrypted file
''' </summary>
Public Class TokenCacheHelper
  Public Property CacheFilePath As String
  Public ReadOnly FileLock = New Object()

  ' Initializes the cache against a storage file. 
  Public Sub New(Postfachname As String)
    CacheFilePath = Path.Combine(Basic.PublicSettings.SettingsPath, Postfachname & ".msalcache.bin3")

    If Not File.Exists(CacheFilePath) Then
      Dim SettingsDir As String = Path.Combine(Basic.PublicSettings.SettingsPath, Postfachname & ".msalcache.bin3")
    End If

    CacheFilePath = Path.Combine(Basic.PublicSettings.SettingsPath, Postfachname & ".msalcache.bin3")
    If Not File.Exists(CacheFilePath) Then
      Dim ParentDir = System.IO.Directory.GetParent(Basic.PublicSettings.SettingsPath)
      If ParentDir IsNot Nothing Then
        Dim TempNewPath = Path.Combine(ParentDir.FullName, Postfachname & ".msalcache.bin3")
        If File.Exists(TempNewPath) Then
          CacheFilePath = TempNewPath
        End If
      End If
    End If
  End Sub

  ' Triggered right before MSAL needs to access the cache.
  ' Reload the cache from the persistent store in case it changed since the last access.
  Public Sub BeforeAccessNotification(args As Microsoft.Identity.Client.TokenCacheNotificationArgs)
    SyncLock FileLock
      If File.Exists(CacheFilePath) Then
        args.TokenCache.DeserializeMsalV3(System.Security.Cryptography.ProtectedData.Unprotect(File.ReadAllBytes(CacheFilePath), Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine), False)
      Else
        args.TokenCache.DeserializeMsalV3(Nothing, False)
      End If
    End SyncLock
  End Sub

  ' Triggered right after MSAL accessed the cache.
  Public Sub AfterAccessNotification(args As Microsoft.Identity.Client.TokenCacheNotificationArgs)
    ' if the access operation resulted in a cache update
    If args.HasStateChanged Then
      SyncLock FileLock
        ' reflect changes in the persistent store
        File.WriteAllBytes(CacheFilePath, System.Security.Cryptography.ProtectedData.Protect(args.TokenCache.SerializeMsalV3(), Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine))
      End SyncLock
    End If
  End Sub

  Public Sub EnableSerialization(tokenCache As Microsoft.Identity.Client.ITokenCache)
    tokenCache.SetBeforeAccess(AddressOf BeforeAccessNotification)
    tokenCache.SetAfterAccess(AddressOf AfterAccessNotification)
  End Sub
End Class
