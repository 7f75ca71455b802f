' Supplies lazily created, per-thread singletons for the application host members and guards the
' construction of Window instances. ThreadStaticInstance keeps one value per thread and per value
' type, built on the first read of GetInstance. ApplicationHost holds one provider each for
' Computer, User, Log and WindowAccessor, and exposes each through a Get property. GetApp casts
' the current WPF Application to App2. WindowAccessor is the group class named by
' MyGroupCollection: its Create__Instance__ builds Window instances and refuses to build a window
' type from inside that type's own constructor, and its Dispose__Instance__ clears them.
Namespace SingletonSupport
    <Global.Microsoft.VisualBasic.HideModuleName()>
    <Global.System.CodeDom.Compiler.GeneratedCode("MyTemplate", "11.0.0.0")>
    Friend Module ProviderSupport

        <Global.System.Runtime.InteropServices.ComVisible(False)>
        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend NotInheritable Class ThreadStaticInstance(Of TValue As New)

            ''' <summary>
            ''' Because the field is both Shared and ThreadStatic, every provider with the same
            ''' TValue shares one value per thread, and any other thread starts with Nothing and
            ''' builds its own.
            ''' </summary>
            <Global.System.ThreadStatic()>
            Private Shared mValue As TValue

            Friend ReadOnly Property GetInstance() As TValue
                <Global.System.Diagnostics.DebuggerHidden()>
                Get
                    ' The first read on a thread creates the value, and later reads on that thread
                    ' return the same object.
                    If mValue Is Nothing Then
                        mValue = New TValue()
                    End If
                    Return mValue
                End Get
            End Property

            <Global.System.Diagnostics.DebuggerHidden()>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Sub New()
            End Sub
        End Class
    End Module
End Namespace

Namespace AppHostSupport
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module ApplicationHost

        ''' <summary>
        ''' Each provider wraps a different type, so each one has its own per-thread slot.
        ''' </summary>
        Private computerProvider As New Global.SingletonSupport.ProviderSupport.ThreadStaticInstance(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private userProvider As New Global.SingletonSupport.ProviderSupport.ThreadStaticInstance(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private windowsProvider As New Global.SingletonSupport.ProviderSupport.ThreadStaticInstance(Of WindowAccessor)
        Private logProvider As New Global.SingletonSupport.ProviderSupport.ThreadStaticInstance(Of Global.Microsoft.VisualBasic.Logging.Log)

        Friend ReadOnly Property GetApp() As Global.ChemProject.App2
            Get
                ' Throws if the running Application is not an App2, and returns Nothing when there
                ' is no current Application.
                Return CType(Global.System.Windows.Application.Current, Global.ChemProject.App2)
            End Get
        End Property

        Friend ReadOnly Property GetComputer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return computerProvider.GetInstance
            End Get
        End Property

        Friend ReadOnly Property GetUser() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return userProvider.GetInstance
            End Get
        End Property

        Friend ReadOnly Property GetLog() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return logProvider.GetInstance
            End Get
        End Property

        Friend ReadOnly Property GetWindows() As WindowAccessor
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                Return windowsProvider.GetInstance
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "AppHostSupport.ApplicationHost.GetWindows")>
        Friend NotInheritable Class WindowAccessor

            ''' <summary>
            ''' Holds the window types whose constructors are running on this thread; it is created
            ''' on first use and each key is removed once its construction ends.
            ''' </summary>
            <Global.System.ThreadStatic()>
            Private Shared windowsBeingCreated As Global.System.Collections.Hashtable

            <Global.System.Diagnostics.DebuggerHidden()>
            Private Shared Function Create__Instance__(Of TWindow As {New, Global.System.Windows.Window})(ByVal Instance As TWindow) As TWindow
                Dim o As TWindow
                ' A passed-in instance is returned as it is; only Nothing leads to a new window
                ' being built.
                If Instance Is Nothing Then
                    If windowsBeingCreated IsNot Nothing Then
                        ' If MainWindow's constructor reads the MainWindow accessor, its type is
                        ' already a key here, so the call throws instead of recursing without end.
                        If windowsBeingCreated.ContainsKey(GetType(TWindow)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        windowsBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    windowsBeingCreated.Add(GetType(TWindow), Nothing)
                    Try
                        o = New TWindow()
                    Finally
                        ' This runs even when the constructor throws, so the type is not left
                        ' marked and a later access can try again.
                        windowsBeingCreated.Remove(GetType(TWindow))
                    End Try
                Else
                    o = Instance
                End If
                Return o
            End Function

            <Global.System.Diagnostics.DebuggerHidden()>
            Private Sub Dispose__Instance__(Of TWindow As Global.System.Windows.Window)(ByRef o As TWindow)
                o = Nothing
            End Sub

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            <Global.System.Diagnostics.DebuggerHidden()>
            Public Sub New()
            End Sub

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode()
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Friend Function GetAccessorType() As Global.System.Type
                Return GetType(WindowAccessor)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function ToString() As String
                Return MyBase.ToString()
            End Function
        End Class
    End Module
End Namespace
