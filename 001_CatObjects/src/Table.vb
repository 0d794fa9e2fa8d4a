''' <summary>
''' Holds a table's name, its connection settings (server, database, user, password and version), a
''' command object, a record set and a cache limit as plain properties. Each getter returns its
''' backing field by assigning to the property name, and each setter stores the value unchanged. No
''' rule links the fields, so they can be set in any order.
''' </summary>
Public Class Table

    ''' <summary>
    ''' Typed as Object, so any value is accepted and callers must cast it back to whatever they
    ''' stored.
    ''' </summary>
    Private mvarCommand As Object
    Private mvarDatabase As String 'local copy
    ''' <summary>
    ''' Starts at 0 until set, and no range is enforced, so a negative value is stored as given.
    ''' </summary>
    Private mvarMaxCachedRelatedRecords As Int32
    Private mvarName As String 'local copy
    ''' <summary>
    ''' Kept as a plain string and returned exactly as it was set.
    ''' </summary>
    Private mvarPassword As String 'local copy
    ''' <summary>
    ''' Stays Nothing until Records is assigned.
    ''' </summary>
    Private mvarRecords As RecordSet
    Private mvarServer As String 'local copy
    Private mvarUser As String 'local copy
    Private mvarVersion As String 'local copy

    Public Property Command() As Object
        Get

            Command = mvarCommand
        End Get
        Set(ByVal value As Object)
            mvarCommand = value
        End Set
    End Property

    Public Property Database() As String
        Get

            Database = mvarDatabase
        End Get
        Set(ByVal value As String)
            mvarDatabase = value
        End Set
    End Property

    Public Property MaxCachedRelatedRecords() As Int32
        Get

            MaxCachedRelatedRecords = mvarMaxCachedRelatedRecords
        End Get
        Set(ByVal value As Int32)
            mvarMaxCachedRelatedRecords = value
        End Set
    End Property

    Public Property Name() As String

        Get

            Name = mvarName
        End Get
        Set(ByVal value As String)
            mvarName = value
        End Set
    End Property

    Public Property Password() As String

        Get

            Password = mvarPassword
        End Get
        Set(ByVal value As String)
            mvarPassword = value
        End Set
    End Property
    Public Property Records() As RecordSet
        Get

            Records = mvarRecords
        End Get
        Set(ByVal value As RecordSet)
            mvarRecords = value
        End Set
    End Property

    Public Property Server() As String
        Get

            Server = mvarServer
        End Get
        Set(ByVal value As String)
            mvarServer = value
        End Set
    End Property

    Public Property User() As String
        Get

            User = mvarUser
        End Get
        Set(ByVal value As String)
            mvarUser = value
        End Set
    End Property
    Public Property Version() As String
        Get

            Version = mvarVersion
        End Get
        Set(ByVal value As String)
            mvarVersion = value
        End Set
    End Property
End Class
