' Supplies the My shortcuts of a WPF project: the current Application, Computer, User and Log
' objects, plus a Windows container that hands out one default instance of each window class. The
' module keeps one ThreadSafeObjectProvider per object, so each object is created on its first
' GetInstance call and reused afterwards. Every window property of MyWindows reads its public
' backing field and passes it to Create__Instance__, which builds the window only while that field
' is Nothing, and then stores the result back. A thread-static table of types under construction
' stops a window's constructor from reaching its own property. Setting a window property to
' Nothing clears the field, so the next read builds a new window, and the partial Application
' class adds an Info property describing the assembly that contains this code.
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.CompilerServices
Imports Microsoft.VisualBasic.Devices
Imports Microsoft.VisualBasic.Logging

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Windows

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider creates its object on the first GetInstance call and returns that same
        ''' object on later calls. The provider keeps a separate instance for each thread, so two
        ''' threads never share one Computer, User, Log or MyWindows object.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Computer)
        Private s_User As New ThreadSafeObjectProvider(Of User)
        Private s_Log As New ThreadSafeObjectProvider(Of Log)
        ''' <summary>
        ''' The Windows container goes through the same per-thread provider, so cached default
        ''' windows belong to the thread that read them. This matches WPF's rule that a window may
        ''' only be used from the thread that created it.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        ''' <summary>
        ''' Returns the Application object for the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' Application.Current is the single WPF Application object, or Nothing before one
                ' exists, and CType passes Nothing through unchanged. With Option Strict on, the
                ' cast throws InvalidCastException if Current is not this project's Application
                ' class.
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Computer
            Get
                ' Repeated reads on one thread return the same Computer object, because the
                ' provider caches it.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As User
            Get
                ' Created lazily through s_User, like Computer; a read from another thread gets
                ' that thread's own User object.
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the application log object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Log
            Get
                ' Cached the same way, so repeated My.Log calls on one thread reuse a single Log
                ' object instead of building new ones.
                Return s_Log.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Provides access to WPF windows defined in this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <DebuggerHidden()> _
            Get
                ' The returned container holds the default window instances, and its fields keep
                ' their windows for as long as the provider keeps the container.
                Return s_Windows.GetInstance()
            End Get
        End Property

        '''<summary>
        ''' Contains types that provide access to WPF windows defined in this project.
        ''' </summary>
        <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        <EditorBrowsable(EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' Backing field for MainWindow. It stays Nothing until the first read of MainWindow
            ''' and returns to Nothing when the property is set to Nothing. Because it is public, it
            ''' can be read without triggering creation.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_MainWindow As MainWindow
            ''' <summary>
            ''' ThreadStatic gives each thread its own table, which is created on first use in
            ''' Create__Instance__. Only the keys matter: each is a window type whose constructor is
            ''' running on this thread, and every value is Nothing.
            ''' </summary>
            <ThreadStatic()> Private Shared s_WindowBeingCreated As Hashtable

            ''' <summary>
            ''' Returns the cached window unchanged, or builds a new T when the caller's field is
            ''' Nothing. Each caller stores the result back into its field, so a window is created
            ''' at most once until that field is cleared. The New constraint permits New T(), and
            ''' the Window constraint limits T to WPF windows.
            ''' </summary>
            <DebuggerHidden()> Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' Example: if MainWindow's constructor reads My.Windows.MainWindow,
                        ' m_MainWindow is still Nothing, because the getter's assignment waits for
                        ' New T() to return. Without this check the nested read would start a
                        ' second MainWindow and recurse until the stack overflows. Because of the
                        ' key added below, the nested call throws instead.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' The first creation on this thread allocates the table, and later calls
                        ' reuse it.
                        s_WindowBeingCreated = New Hashtable
                    End If
                    ' Registering the type before its constructor runs lets the check above see a
                    ' nested request. The check has just ruled out a duplicate key, so Add does
                    ' not throw here.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Finally removes the key whether the constructor returns or throws.
                        ' Otherwise a failed construction would leave the type marked and make
                        ' every later attempt on this thread throw InvalidOperationException.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    ' An existing window is returned as is, even after it has been closed; only
                    ' clearing the field through a setter leads to a new one.
                    Return instance
                End If
            End Function

            ''' <summary>
            ''' Clears the caller's variable through ByRef, which is how every setter resets its
            ''' backing field. The window object itself is not closed or otherwise touched here.
            ''' </summary>
            <DebuggerHidden()> Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            <DebuggerHidden()> _
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public Sub New()
                ' The public parameterless constructor satisfies the New constraint that lets the
                ' provider create the container.
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Equals, GetHashCode and ToString only forward to Object. Their one addition is the
            ''' EditorBrowsable Never attribute, which keeps them out of IntelliSense listings of
            ''' My.Windows.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <EditorBrowsable(EditorBrowsableState.Never)> Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode()
            End Function

            ''' <summary>
            ''' Overloads shadows Object.GetType for Friend callers. Because the class is
            ''' NotInheritable, GetType(MyWindows) is the same type the runtime would report.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Friend Overloads Function [GetType]() As Type
                Return GetType(MyWindows)
            End Function

            <EditorBrowsable(EditorBrowsableState.Never)> Public Overrides Function ToString() As String
                Return MyBase.ToString()
            End Function

            ''' <summary>
            ''' Returns a MainWindow initialized with the specified arguments
            ''' </summary>
            Public Property MainWindow() As MainWindow
                <DebuggerHidden()> Get
                    ' Writing the result back is what caches the window: the first read builds it,
                    ' and later reads find the field set and get the same object.
                    m_MainWindow = Create__Instance__(m_MainWindow)
                    Return m_MainWindow
                End Get
                <DebuggerHidden()> Set(ByVal value As MainWindow)
                    ' Assigning the current value, including Nothing when no window is cached,
                    ' exits without change. Any other non-Nothing window throws ArgumentException,
                    ' so a window can be dropped from the cache but never swapped for another.
                    If value Is m_MainWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    ' After this the field is Nothing, so the next read of MainWindow constructs a
                    ' fresh window.
                    Dispose__Instance__(m_MainWindow)
                End Set
            End Property

            ''' <summary>
            ''' winAbout follows the same cache-on-read, clear-on-Nothing pattern as MainWindow,
            ''' with its own backing field.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winAbout As winAbout

            ''' <summary>
            ''' Returns a winAbout initialized with the specified arguments
            ''' </summary>
            Public Property winAbout() As winAbout
                <DebuggerHidden()> Get
                    ' If winAbout's constructor reads My.Windows.winAbout, this call throws
                    ' InvalidOperationException rather than recursing.
                    m_winAbout = Create__Instance__(m_winAbout)
                    Return m_winAbout
                End Get
                <DebuggerHidden()> Set(ByVal value As winAbout)
                    If value Is m_winAbout Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    ' Clears only the cache; a winAbout that is still open is not closed here.
                    Dispose__Instance__(m_winAbout)
                End Set
            End Property

            ''' <summary>
            ''' Backing field for winAddDB; it is Nothing until the first read.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winAddDB As winAddDB

            ''' <summary>
            ''' Returns a winAddDB initialized with the specified arguments
            ''' </summary>
            Public Property winAddDB() As winAddDB
                <DebuggerHidden()> Get
                    ' The first read on a thread builds winAddDB with its parameterless
                    ' constructor, and later reads return the stored object.
                    m_winAddDB = Create__Instance__(m_winAddDB)
                    Return m_winAddDB
                End Get
                <DebuggerHidden()> Set(ByVal value As winAddDB)
                    If value Is m_winAddDB Then Exit Property
                    ' Only Nothing may be assigned; passing any other winAddDB instance throws
                    ' ArgumentException.
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_winAddDB)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winEditAnswers, filled on first read and emptied by assigning Nothing.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winEditAnswers As winEditAnswers

            ''' <summary>
            ''' Returns a winEditAnswers initialized with the specified arguments
            ''' </summary>
            Public Property winEditAnswers() As winEditAnswers
                <DebuggerHidden()> Get
                    ' A second read returns the same winEditAnswers until the property is set to
                    ' Nothing.
                    m_winEditAnswers = Create__Instance__(m_winEditAnswers)
                    Return m_winEditAnswers
                End Get
                <DebuggerHidden()> Set(ByVal value As winEditAnswers)
                    If value Is m_winEditAnswers Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_winEditAnswers)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winFTPSettings, following the same rules as MainWindow.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winFTPSettings As winFTPSettings

            ''' <summary>
            ''' Returns a winFTPSettings initialized with the specified arguments
            ''' </summary>
            Public Property winFTPSettings() As winFTPSettings
                <DebuggerHidden()> Get
                    m_winFTPSettings = Create__Instance__(m_winFTPSettings)
                    Return m_winFTPSettings
                End Get
                <DebuggerHidden()> Set(ByVal value As winFTPSettings)
                    ' Setting the property to Nothing when no winFTPSettings is cached exits here
                    ' without effect.
                    If value Is m_winFTPSettings Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_winFTPSettings)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winLaTeXSettings, filled and cleared like the other window fields.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winLaTeXSettings As winLaTeXSettings

            ''' <summary>
            ''' Returns a winLaTeXSettings initialized with the specified arguments
            ''' </summary>
            Public Property winLaTeXSettings() As winLaTeXSettings
                <DebuggerHidden()> Get
                    ' Creation goes through the shared guard, so a winLaTeXSettings constructor
                    ' cannot read this property.
                    m_winLaTeXSettings = Create__Instance__(m_winLaTeXSettings)
                    Return m_winLaTeXSettings
                End Get
                <DebuggerHidden()> Set(ByVal value As winLaTeXSettings)
                    If value Is m_winLaTeXSettings Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_winLaTeXSettings)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winLoadAveragesColumn; being public, it can be checked for Nothing without
            ''' building a window.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winLoadAveragesColumn As winLoadAveragesColumn

            ''' <summary>
            ''' Returns a winLoadAveragesColumn initialized with the specified arguments
            ''' </summary>
            Public Property winLoadAveragesColumn() As winLoadAveragesColumn
                <DebuggerHidden()> Get
                    m_winLoadAveragesColumn = Create__Instance__(m_winLoadAveragesColumn)
                    Return m_winLoadAveragesColumn
                End Get
                <DebuggerHidden()> Set(ByVal value As winLoadAveragesColumn)
                    If value Is m_winLoadAveragesColumn Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    ' The next read after this builds a new winLoadAveragesColumn.
                    Dispose__Instance__(m_winLoadAveragesColumn)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winMergingMode, owned by this thread's MyWindows container.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winMergingMode As winMergingMode

            ''' <summary>
            ''' Returns a winMergingMode initialized with the specified arguments
            ''' </summary>
            Public Property winMergingMode() As winMergingMode
                <DebuggerHidden()> Get
                    ' If the constructor throws, the exception propagates, the field stays Nothing
                    ' and the type key is removed, so a later read retries.
                    m_winMergingMode = Create__Instance__(m_winMergingMode)
                    Return m_winMergingMode
                End Get
                <DebuggerHidden()> Set(ByVal value As winMergingMode)
                    If value Is m_winMergingMode Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_winMergingMode)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winPrintQuestionnaires, handled like MainWindow.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winPrintQuestionnaires As winPrintQuestionnaires

            ''' <summary>
            ''' Returns a winPrintQuestionnaires initialized with the specified arguments
            ''' </summary>
            Public Property winPrintQuestionnaires() As winPrintQuestionnaires
                <DebuggerHidden()> Get
                    m_winPrintQuestionnaires = Create__Instance__(m_winPrintQuestionnaires)
                    Return m_winPrintQuestionnaires
                End Get
                <DebuggerHidden()> Set(ByVal value As winPrintQuestionnaires)
                    If value Is m_winPrintQuestionnaires Then Exit Property
                    ' A different winPrintQuestionnaires cannot be installed here; only clearing
                    ' is allowed.
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_winPrintQuestionnaires)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winQInQuestionnaires, filled on first read.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winQInQuestionnaires As winQInQuestionnaires

            ''' <summary>
            ''' Returns a winQInQuestionnaires initialized with the specified arguments
            ''' </summary>
            Public Property winQInQuestionnaires() As winQInQuestionnaires
                <DebuggerHidden()> Get
                    ' Builds winQInQuestionnaires only when the field is Nothing, then keeps it.
                    m_winQInQuestionnaires = Create__Instance__(m_winQInQuestionnaires)
                    Return m_winQInQuestionnaires
                End Get
                <DebuggerHidden()> Set(ByVal value As winQInQuestionnaires)
                    If value Is m_winQInQuestionnaires Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_winQInQuestionnaires)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winRecords, following the shared pattern.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winRecords As winRecords

            ''' <summary>
            ''' Returns a winRecords initialized with the specified arguments
            ''' </summary>
            Public Property winRecords() As winRecords
                <DebuggerHidden()> Get
                    m_winRecords = Create__Instance__(m_winRecords)
                    Return m_winRecords
                End Get
                <DebuggerHidden()> Set(ByVal value As winRecords)
                    If value Is m_winRecords Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    ' Resetting to Nothing makes the next read construct a fresh winRecords.
                    Dispose__Instance__(m_winRecords)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winRegister.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winRegister As winRegister

            ''' <summary>
            ''' Returns a winRegister initialized with the specified arguments
            ''' </summary>
            Public Property winRegister() As winRegister
                <DebuggerHidden()> Get
                    ' The first read creates winRegister on the calling thread's container, and
                    ' later reads reuse it.
                    m_winRegister = Create__Instance__(m_winRegister)
                    Return m_winRegister
                End Get
                <DebuggerHidden()> Set(ByVal value As winRegister)
                    If value Is m_winRegister Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_winRegister)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winSearchCat.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winSearchCat As winSearchCat

            ''' <summary>
            ''' Returns a winSearchCat initialized with the specified arguments
            ''' </summary>
            Public Property winSearchCat() As winSearchCat
                <DebuggerHidden()> Get
                    m_winSearchCat = Create__Instance__(m_winSearchCat)
                    Return m_winSearchCat
                End Get
                <DebuggerHidden()> Set(ByVal value As winSearchCat)
                    If value Is m_winSearchCat Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    ' Drops the cached winSearchCat so the next read builds a new one.
                    Dispose__Instance__(m_winSearchCat)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winSearchQ.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winSearchQ As winSearchQ

            ''' <summary>
            ''' Returns a winSearchQ initialized with the specified arguments
            ''' </summary>
            Public Property winSearchQ() As winSearchQ
                <DebuggerHidden()> Get
                    ' Same lazy creation as the other windows, guarded against reads from
                    ' winSearchQ's own constructor.
                    m_winSearchQ = Create__Instance__(m_winSearchQ)
                    Return m_winSearchQ
                End Get
                <DebuggerHidden()> Set(ByVal value As winSearchQ)
                    If value Is m_winSearchQ Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_winSearchQ)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winSetBeginningOfYear.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winSetBeginningOfYear As winSetBeginningOfYear

            ''' <summary>
            ''' Returns a winSetBeginningOfYear initialized with the specified arguments
            ''' </summary>
            Public Property winSetBeginningOfYear() As winSetBeginningOfYear
                <DebuggerHidden()> Get
                    m_winSetBeginningOfYear = Create__Instance__(m_winSetBeginningOfYear)
                    Return m_winSetBeginningOfYear
                End Get
                <DebuggerHidden()> Set(ByVal value As winSetBeginningOfYear)
                    If value Is m_winSetBeginningOfYear Then Exit Property
                    ' Assigning any window other than Nothing is rejected with ArgumentException.
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_winSetBeginningOfYear)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winStudents.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winStudents As winStudents

            ''' <summary>
            ''' Returns a winStudents initialized with the specified arguments
            ''' </summary>
            Public Property winStudents() As winStudents
                <DebuggerHidden()> Get
                    ' Reads on one thread share a single winStudents until the property is set to
                    ' Nothing.
                    m_winStudents = Create__Instance__(m_winStudents)
                    Return m_winStudents
                End Get
                <DebuggerHidden()> Set(ByVal value As winStudents)
                    If value Is m_winStudents Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_winStudents)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winTCPSettings.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winTCPSettings As winTCPSettings

            ''' <summary>
            ''' Returns a winTCPSettings initialized with the specified arguments
            ''' </summary>
            Public Property winTCPSettings() As winTCPSettings
                <DebuggerHidden()> Get
                    m_winTCPSettings = Create__Instance__(m_winTCPSettings)
                    Return m_winTCPSettings
                End Get
                <DebuggerHidden()> Set(ByVal value As winTCPSettings)
                    If value Is m_winTCPSettings Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    ' Only the reference is cleared; the window object is left untouched.
                    Dispose__Instance__(m_winTCPSettings)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winTestLabel.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winTestLabel As winTestLabel

            ''' <summary>
            ''' Returns a winTestLabel initialized with the specified arguments
            ''' </summary>
            Public Property winTestLabel() As winTestLabel
                <DebuggerHidden()> Get
                    ' A nested read from winTestLabel's own constructor throws
                    ' InvalidOperationException.
                    m_winTestLabel = Create__Instance__(m_winTestLabel)
                    Return m_winTestLabel
                End Get
                <DebuggerHidden()> Set(ByVal value As winTestLabel)
                    If value Is m_winTestLabel Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_winTestLabel)
                End Set
            End Property

            ''' <summary>
            ''' Cache for winUseAsID, the last window handled by the same pattern.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> Public m_winUseAsID As winUseAsID

            ''' <summary>
            ''' Returns a winUseAsID initialized with the specified arguments
            ''' </summary>
            Public Property winUseAsID() As winUseAsID
                <DebuggerHidden()> Get
                    m_winUseAsID = Create__Instance__(m_winUseAsID)
                    Return m_winUseAsID
                End Get
                <DebuggerHidden()> Set(ByVal value As winUseAsID)
                    If value Is m_winUseAsID Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    ' After this the field is Nothing, so the next read of winUseAsID builds a new
                    ' window.
                    Dispose__Instance__(m_winUseAsID)
                End Set
            End Property
        End Class
    End Module
End Namespace
Partial Class Application
    Inherits Global.System.Windows.Application
    ''' <summary>
    ''' Returns the assembly's version, copyright and other information.
    ''' </summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()> _
        Get
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
