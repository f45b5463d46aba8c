Option Strict Off
Option Explicit On

' Rest of the generated PelnoLia client: the enums of TaskState (names as the service sends them),
' the completed-event arguments Reference.vb lacks and one event handler delegate per operation.
Namespace PelnoLia

    ''' <summary>
    ''' XmlSerializer reads and writes each member by its declared name, not its number. A response
    ''' whose text matches no member here makes deserialization throw an InvalidOperationException.
    ''' The XmlType namespace must match the one the service's schema uses for this type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://solnedex.net/bmdghost")>  _
    Public Enum TaskStates
        ''' <summary>
        ''' As the first member, TaskNone has the value 0 and is what any unassigned TaskStates
        ''' field or variable holds, so reading it cannot tell a state never set apart from one the
        ''' service sent.
        ''' </summary>
        TaskNone
        TaskNew
        TaskRunning
        ''' <summary>
        ''' Numbers follow declaration order, from TaskNone at 0 to TaskError at 4. A member
        ''' inserted above another shifts the later numbers, which matters wherever a state is
        ''' stored or compared as an integer, though the XML text stays the same.
        ''' </summary>
        TaskFinished
        TaskError
    End Enum

    ''' <summary>
    ''' The mapping works by name here too, as in TaskStates: the XML carries the member name, so
    ''' renaming a member changes what is accepted and sent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://solnedex.net/bmdghost")>  _
    Public Enum TaskErrors
        ''' <summary>
        ''' ErrorNone is 0, the default of an unset TaskErrors value, and the members count up in
        ''' the order written to ErrorFirmenbuchLogin at 10.
        ''' </summary>
        ErrorNone
        ErrorOther
        ErrorScriptParse
        ErrorInternetConnection
        ErrorFinOn
        ErrorFinOnLoginMissing
        ErrorFinOnLogin
        ErrorFinOnBRZ
        ErrorEdikte
        ErrorFirmenbuch
        ErrorFirmenbuchLogin
    End Enum

    ''' <summary>
    ''' Holds the completion arguments for quitTask. The Friend constructor lets only code in this
    ''' assembly build one, from the reply values, any exception, the cancel flag and the user state
    ''' object given to the asynchronous call.
    ''' </summary>
    Public Class quitTaskCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Keeps the array reference as passed, and only element 0 is ever read from it.
        ''' </summary>
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class stores exception, cancelled and userState, which back Error,
            ' Cancelled and UserState and decide whether Result may be read.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws before any cast. When Error is set it throws a TargetInvocationException
                ' wrapping that exception, and when Cancelled is True it throws an
                ' InvalidOperationException, so a handler should check Error and Cancelled before
                ' touching Result.
                Me.RaiseExceptionIfNecessary
                ' With Option Strict Off this is a late-bound conversion: a boxed Boolean passes
                ' through, Nothing becomes False and a string such as "True" is parsed. An array
                ' of length zero throws IndexOutOfRangeException.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same layout as quitTaskCompletedEventArgs, with the first reply value read as Long.
    ''' </summary>
    Public Class VMSpiegelAktualisierenCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                ' Converts from Object to Long: a boxed Integer 5 widens to 5L, a boxed Double 2.5
                ' becomes 2 by banker's rounding, a string "12" is parsed to 12 and Nothing gives
                ' 0. A value that cannot be converted throws InvalidCastException.
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    Public Class FinOnAbfrageCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                ' Because Nothing in element 0 yields 0, a Result of 0 looks the same whether the
                ' reply held 0 or held no value.
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    Public Class VollmachtStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                ' The check above means a failed or cancelled call never reaches this cast, so a
                ' conversion error here always comes from a reply value itself.
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    Public Class getVollmachtStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As VollmachtResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' For a class type CType is a reference conversion. Nothing stays Nothing, so a
                ' handler must test for it, and an element of another type throws
                ' InvalidCastException.
                Return CType(Me.results(0),VollmachtResponse)
            End Get
        End Property
    End Class

    Public Class getVollmachtStatus2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As VollmachtResponse2
            Get
                Me.RaiseExceptionIfNecessary
                ' Same reference conversion as in getVollmachtStatusCompletedEventArgs: Nothing
                ' passes through unchanged and no copy of the response object is made.
                Return CType(Me.results(0),VollmachtResponse2)
            End Get
        End Property
    End Class

    Public Class getVollmachtStatus3CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As VollmachtResponse3
            Get
                Me.RaiseExceptionIfNecessary
                ' As with the other response classes, a Nothing reply reaches the handler as
                ' Nothing rather than as an empty object.
                Return CType(Me.results(0),VollmachtResponse3)
            End Get
        End Property
    End Class

    Public Class VollmachtAendernCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                ' Same late-bound Long conversion as VMSpiegelAktualisierenCompletedEventArgs,
                ' with the same handling of Nothing and of strings.
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    Public Class VollmachtAendern2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    Public Class VollmachtAendern3CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Each delegate fixes the handler signature for one operation's completed event: the sender
    ''' and that operation's own arguments type, whose Result has that operation's type.
    ''' </summary>
    Public Delegate Sub WeBeKu_BeschaeftigtenstandCompletedEventHandler(ByVal sender As Object, ByVal e As WeBeKu_BeschaeftigtenstandCompletedEventArgs)
    Public Delegate Sub WeBeKu_BeitragskontoCompletedEventHandler(ByVal sender As Object, ByVal e As WeBeKu_BeitragskontoCompletedEventArgs)
    Public Delegate Sub getWeBeKuBeitragskontoCompletedEventHandler(ByVal sender As Object, ByVal e As getWeBeKuBeitragskontoCompletedEventArgs)
    Public Delegate Sub getWeBeKuBeitragskontoVonBisCompletedEventHandler(ByVal sender As Object, ByVal e As getWeBeKuBeitragskontoVonBisCompletedEventArgs)
    Public Delegate Sub LohnzettelAbfrageCompletedEventHandler(ByVal sender As Object, ByVal e As LohnzettelAbfrageCompletedEventArgs)
    Public Delegate Sub enableTaskprocessingCompletedEventHandler(ByVal sender As Object, ByVal e As enableTaskprocessingCompletedEventArgs)
    Public Delegate Sub UebertragungsantragCompletedEventHandler(ByVal sender As Object, ByVal e As UebertragungsantragCompletedEventArgs)
    Public Delegate Sub getLohnzettelCompletedEventHandler(ByVal sender As Object, ByVal e As getLohnzettelCompletedEventArgs)
    Public Delegate Sub JahreszusammenstellungCompletedEventHandler(ByVal sender As Object, ByVal e As JahreszusammenstellungCompletedEventArgs)
    Public Delegate Sub readSettingsCompletedEventHandler(ByVal sender As Object, ByVal e As readSettingsCompletedEventArgs)
    Public Delegate Sub getVersionCompletedEventHandler(ByVal sender As Object, ByVal e As getVersionCompletedEventArgs)
    Public Delegate Sub getInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getInfoCompletedEventArgs)
    Public Delegate Sub getGhostSettingCompletedEventHandler(ByVal sender As Object, ByVal e As getGhostSettingCompletedEventArgs)
    Public Delegate Sub ZahlungsplanCompletedEventHandler(ByVal sender As Object, ByVal e As ZahlungsplanCompletedEventArgs)
    Public Delegate Sub getJahreszusammenstellungCompletedEventHandler(ByVal sender As Object, ByVal e As getJahreszusammenstellungCompletedEventArgs)
    Public Delegate Sub getAbgabenkontoCompletedEventHandler(ByVal sender As Object, ByVal e As getAbgabenkontoCompletedEventArgs)
    Public Delegate Sub getVMSpiegelCompletedEventHandler(ByVal sender As Object, ByVal e As getVMSpiegelCompletedEventArgs)
    Public Delegate Sub getSaldoCompletedEventHandler(ByVal sender As Object, ByVal e As getSaldoCompletedEventArgs)
    Public Delegate Sub getSaldo2CompletedEventHandler(ByVal sender As Object, ByVal e As getSaldo2CompletedEventArgs)
    Public Delegate Sub getSaldo3CompletedEventHandler(ByVal sender As Object, ByVal e As getSaldo3CompletedEventArgs)
    Public Delegate Sub manuellesAutoverbuchenCompletedEventHandler(ByVal sender As Object, ByVal e As manuellesAutoverbuchenCompletedEventArgs)
    Public Delegate Sub IsBusyTaskStateCompletedEventHandler(ByVal sender As Object, ByVal e As IsBusyTaskStateCompletedEventArgs)
    Public Delegate Sub getTaskStateCompletedEventHandler(ByVal sender As Object, ByVal e As getTaskStateCompletedEventArgs)
    Public Delegate Sub getTaskState2CompletedEventHandler(ByVal sender As Object, ByVal e As getTaskState2CompletedEventArgs)
    ''' <summary>
    ''' quitTask's handler receives the arguments declared above. A method declared with e As
    ''' AsyncCompletedEventArgs also binds through Visual Basic's relaxed delegate conversion, but
    ''' then Result is reachable only after a cast.
    ''' </summary>
    Public Delegate Sub quitTaskCompletedEventHandler(ByVal sender As Object, ByVal e As quitTaskCompletedEventArgs)
    Public Delegate Sub VMSpiegelAktualisierenCompletedEventHandler(ByVal sender As Object, ByVal e As VMSpiegelAktualisierenCompletedEventArgs)
    Public Delegate Sub FinOnAbfrageCompletedEventHandler(ByVal sender As Object, ByVal e As FinOnAbfrageCompletedEventArgs)
    Public Delegate Sub VollmachtStatusCompletedEventHandler(ByVal sender As Object, ByVal e As VollmachtStatusCompletedEventArgs)
    ''' <summary>
    ''' A handler for getVollmachtStatus gets a VollmachtResponse from e.Result, which can be
    ''' Nothing, as noted on that property.
    ''' </summary>
    Public Delegate Sub getVollmachtStatusCompletedEventHandler(ByVal sender As Object, ByVal e As getVollmachtStatusCompletedEventArgs)
    Public Delegate Sub getVollmachtStatus2CompletedEventHandler(ByVal sender As Object, ByVal e As getVollmachtStatus2CompletedEventArgs)
    Public Delegate Sub getVollmachtStatus3CompletedEventHandler(ByVal sender As Object, ByVal e As getVollmachtStatus3CompletedEventArgs)
    Public Delegate Sub VollmachtAendernCompletedEventHandler(ByVal sender As Object, ByVal e As VollmachtAendernCompletedEventArgs)
    Public Delegate Sub VollmachtAendern2CompletedEventHandler(ByVal sender As Object, ByVal e As VollmachtAendern2CompletedEventArgs)
    ''' <summary>
    ''' Delegates are multicast: a handler added with AddHandler stays attached until RemoveHandler,
    ''' so one added again before each call runs once for every time it was added.
    ''' </summary>
    Public Delegate Sub VollmachtAendern3CompletedEventHandler(ByVal sender As Object, ByVal e As VollmachtAendern3CompletedEventArgs)

End Namespace
