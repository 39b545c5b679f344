' Keeps a process-wide registry, reached through Instance, that maps a type to a list of objects
' registered for it. SetProvider replaces a type's list with one object. AddProvider appends to it
' and by default refuses a type whose key already exists. Lookups return the first element of the
' list, or a cast copy of the whole list. Each method takes its own lock object, so a lock only
' serializes calls to that same method, while the concurrent dictionary keeps single-key
' operations consistent. A key can exist with an empty list, which changes how the add and default
' methods behave.
Imports System.Collections.Concurrent

Public Class ServiceProviders
    Public Shared Property Instance as New ServiceProviders

    ''' <summary>
    ''' Keyed by the generic type argument given at registration, not the runtime type of the
    ''' object, so an object registered under an interface is only found under that interface.
    ''' </summary>
    Dim Providers As New ConcurrentDictionary(Of Type,List(Of object))

    Dim lock_SetProvider as New Object
    Dim lock_AddProviderWithoutDefault as New Object
    Dim lock_AddProviderWithDefault as New Object
    Dim lock_GetOrCreateDefault as New Object
    Dim lock_GetProvidersList as new Object


    Public Sub SetProvider(Of Tprovider)(providerObject As Tprovider)
        SyncLock lock_SetProvider
            Dim providerList as List(Of object) = Nothing
            If Not Providers.TryGetValue(GetType(Tprovider), providerList ) Then
                providerList= new List(Of object)()
                Providers.TryAdd(GetType(Tprovider), providerList)
            Else
                ' Clearing keeps the same list instance in the dictionary, so the new object
                ' becomes element 0 for later lookups.
                providerList.Clear()
            End If
            providerList.Add(providerObject)
        End SyncLock
    End Sub

    ''' <param name="providerObject">Provider object to register.</param>
    ''' <param name="bCheckIfExists">If True, will check if there is already a registered provider of a given type. Default value is True.</param>
    Public Sub AddProvider(Of Tprovider)(providerObject As Tprovider, Optional ByVal bCheckIfExists As Boolean =True)
        SyncLock lock_AddProviderWithoutDefault
            ' Only the key is tested, so a type whose empty list was created by GetProvidersList
            ' already counts as registered and throws here.
            If bCheckIfExists AndAlso Providers.ContainsKey(GetType(Tprovider)) Then
                Throw New ArgumentException("There is already a service provider of type " & GetType(Tprovider).Name)
            End If

            Dim providerList as List(Of object) = Nothing
            If Not Providers.TryGetValue(GetType(Tprovider), providerList ) Then
                providerList= new List(Of object)()
                Providers.TryAdd(GetType(Tprovider), providerList)
            End If
            providerList.Add(providerObject)
        End SyncLock
    End Sub

    Public Sub AddProvider(Of Tprovider As New )(Optional ByVal bCheckIfExists As Boolean =True)
        SyncLock lock_AddProviderWithDefault
            If bCheckIfExists AndAlso Providers.ContainsKey(GetType(Tprovider)) Then
                Throw New ArgumentException("There is already a service provider of type " & GetType(Tprovider).Name)
            End If

            ' The check is repeated inside the other overload under a different lock; with
            ' bCheckIfExists False the new instance is appended after any existing ones.
            Dim providerObject = New Tprovider
            AddProvider(of Tprovider)(providerObject, bCheckIfExists )
        End SyncLock
    End Sub

    Public Function GetProvider(Of Tprovider)() As Tprovider
        ' A missing key, an empty list and a failed cast all surface as IndexOutOfRangeException,
        ' with the original error as inner exception.
        Try
            Return DirectCast(Providers(GetType(Tprovider)) (0), Tprovider)
        Catch th as Exception
            Throw New IndexOutOfRangeException( $"Cent find service provider {GetType(Tprovider).Name.ToUpper()} ({GetType(Tprovider).FullName})" , th)
        End Try
    End Function

    ''' <summary>
    ''' Gets the specified provider if it exists (Thread safe), else returns Nothing/Null
    ''' </summary>
    Public Function GetProviderOrNull(Of Tprovider)() As Tprovider
        Dim ProviderList as List(Of Object) = Nothing

        If Providers.TryGetValue(GetType(Tprovider), ProviderList )  Then
            If ProviderList.Count > 0 Then
                Return DirectCast(ProviderList.Item(0), Tprovider)
            End If
        End If
        ' For a value type Tprovider this yields its default value; a stored object of another
        ' type still makes DirectCast above throw InvalidCastException.
        Return Nothing
    End Function

    Public Function GetOrCreateDefault(Of Tprovider, TdefaultProviderType As New)() As Tprovider
        SyncLock lock_GetOrCreateDefault
            ' A key that exists with an empty list skips creation, so GetProvider below then
            ' throws.
            If Not Providers.ContainsKey(GetType(Tprovider)) Then
                AddProvider(Of Tprovider)(DirectCast(CObj(New TdefaultProviderType), Tprovider))
            End If
        End SyncLock
        ' Runs outside the lock and reads whatever object is first in the list at that moment.
        Return GetProvider(Of Tprovider)()
    End Function

    Public Function GetProvidersList(Of Tprovider)() As IList(Of Tprovider)
        SyncLock lock_GetProvidersList
            Dim providerList as List(Of Object) = Nothing
            ' Asking for a list registers an empty one for the type as a side effect.
            If Not Providers.TryGetValue(GetType(Tprovider), providerList ) Then
                providerList= new List(Of Object)()
                Providers.TryAdd(GetType(Tprovider), providerList)
            End If
            ' Returns a new list, so callers cannot change the registry through it; ToList throws
            ' InvalidCastException if any element is not a Tprovider.
            Return providerList.Cast(Of Tprovider)().ToList()
        End SyncLock
    End Function
End Class
