' Adds members to the My namespace of a WPF project when the project's My type is not Empty: the
' running application cast to CLTInfo.Application, and lazily created Computer, User, Log and
' Windows objects. Each of those four is held by a ThreadSafeObjectProvider, which creates its
' object on the first GetInstance call and hands the same one back on later calls. MyWindows
' exposes one property per window class. Each getter builds its window on first read through
' Create__Instance__. Each setter only accepts Nothing, which drops the stored window so the next
' read builds a fresh one.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF
    ''' projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Returns the application object for the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Global.CLTInfo.Application
            Get
                ' Application.Current is whatever Application object is running. CType throws
                ' InvalidCastException if that object is not a CLTInfo.Application, and gives
                ' Nothing when no application exists yet.
                Return CType(Global.System.Windows.Application.Current, Global.CLTInfo.Application)
            End Get
        End Property
        ''' <summary>
        ''' Holds the Computer object for the Computer property; the provider builds it on demand
        ''' rather than when the module loads.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Same on-demand pattern as s_Computer, for the User object.
        ''' </summary>
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' Returns information for the current user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Same on-demand pattern, for the Log object.
        ''' </summary>
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Returns application log object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provider for the MyWindows container, so the windows created through My.Windows are
        ''' stored in one MyWindows object and reused across reads.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)

        ''' <summary>
        ''' Returns helpers for the windows in the My Namespace.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Provides strongly-typed instances of all Windows for easy access in the My.Windows namespace.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' Used to simulate a using block on Windows
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            ''' <summary>
            ''' Returns the existing window, or creates one with its parameterless constructor. The
            ''' type is marked while being created, so if that constructor reads the same My.Windows
            ''' property, an InvalidOperationException is thrown instead of recursing. The mark is
            ''' removed when the constructor returns or throws.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal Instance As T) As T
                ' A window already stored in the caller's field is returned unchanged; only an
                ' empty field leads to construction.
                If Instance Is Nothing Then
                    ' The table is ThreadStatic, so each thread starts with Nothing and builds its
                    ' own table; a type marked on one thread does not block creation on another.
                    If s_WindowBeingCreated IsNot Nothing Then
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            ' Reached when a window's own constructor reads its My.Windows
                            ' property. The field is still Nothing because New T() has not
                            ' returned, so without this check the getter would call New T() again
                            ' and recurse without end.
                            Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If
                    ' Marks T as under construction; only the key matters and the value is
                    ' Nothing. Add would throw on a duplicate key, which the check above rules
                    ' out.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        ' The caller writes this result back to its field, so the window is kept
                        ' only after its constructor returns. If the constructor throws, the field
                        ' stays Nothing and the exception reaches the caller.
                        Return New T()
                    Finally
                        ' Runs on success and on failure, so a constructor that throws does not
                        ' leave T marked and block every later read on this thread.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return Instance
                End If
            End Function

            ''' <summary>
            ''' Clears the caller's field through ByRef; the window object itself is not closed or
            ''' otherwise touched here. The next getter read then constructs a new window.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            ''' <summary>
            ''' A public parameterless constructor lets ThreadSafeObjectProvider create MyWindows;
            ''' the attribute keeps it out of IntelliSense.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Equals, GetHashCode, ToString and GetType are redeclared only to hide them from
            ''' IntelliSense. The first three defer to Object, and GetType returns the MyWindows
            ''' type.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function

            ''' <summary>
            ''' Overloads hides Object.GetType for callers that see a MyWindows reference; because
            ''' the class is NotInheritable, the result matches what Object.GetType would give.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Type
                Return GetType(MyWindows)
            End Function

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function


            ''' <summary>
            ''' Backing field for MainWindow. Because it is Public, code can test it for Nothing
            ''' without triggering creation.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_MainWindow As MainWindow

            ''' <summary>
            ''' Reading creates the window on first use and stores it. Setting it to Nothing forgets
            ''' the window, setting the same instance does nothing, and any other value throws
            ''' ArgumentException. The winAbout, winFilter and winSettings properties follow the
            ''' same rules.
            ''' </summary>
            Public Property MainWindow() As MainWindow
                Get
                    ' Writing the result back is what keeps the window, because Create__Instance__
                    ' returns a new T without storing it.
                    Me.m_MainWindow = Create__Instance__(Me.m_MainWindow)
                    Return Me.m_MainWindow
                End Get
                Set(ByVal value As MainWindow)
                    ' Assigning the stored window to itself does nothing. This includes assigning
                    ' Nothing to an empty field.
                    If value Is Me.m_MainWindow Then Exit Property
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Me.m_MainWindow)
                        Exit Property
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property


            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_winAbout As winAbout

            Public Property winAbout() As winAbout
                Get
                    Me.m_winAbout = Create__Instance__(Me.m_winAbout)
                    Return Me.m_winAbout
                End Get
                Set(ByVal value As winAbout)
                    If value Is Me.m_winAbout Then Exit Property
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Me.m_winAbout)
                        Exit Property
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property


            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_winFilter As winFilter

            Public Property winFilter() As winFilter
                Get
                    Me.m_winFilter = Create__Instance__(Me.m_winFilter)
                    Return Me.m_winFilter
                End Get
                Set(ByVal value As winFilter)
                    If value Is Me.m_winFilter Then Exit Property
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Me.m_winFilter)
                        Exit Property
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_winSettings As winSettings

            Public Property winSettings() As winSettings
                Get
                    Me.m_winSettings = Create__Instance__(Me.m_winSettings)
                    Return Me.m_winSettings
                End Get
                Set(ByVal value As winSettings)
                    If value Is Me.m_winSettings Then Exit Property
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Me.m_winSettings)
                        Exit Property
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property


        End Class
    End Module
End Namespace

#End If
