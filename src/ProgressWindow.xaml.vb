Imports System.Windows

''' <summary>
''' Shows BuildRom's steps. BuildRom calls every member on its worker thread, so each one hands
''' its work to the window's Dispatcher.
''' </summary>
Public Class ProgressWindow

    ' BuildRom's steps, in its order.
    Private ReadOnly StepNames As String() = {"Find Java", "Prepare the working folder", "Extract the N1 ROM", "Extract the Liquid ROM", "Copy the tools", "Decompile Liquid's services.jar", "Decompile N1's services.jar", "Patch the proximity sensor", "LED notifications", "USB debugging", "Rebuild services.jar", "Replace apps and libs", "Delete Torch and FM apps", "Update build.prop", "Build the zip", "Sign the package"}
    Private CurrentStep As Integer = -1

    Public Sub New()
        InitializeComponent()
        For Each name As String In StepNames
            StepList.Items.Add(name & " - waiting")
        Next
    End Sub

    Private Sub ShowCurrentStep(ByVal state As String)
        StepList.Items(CurrentStep) = StepNames(CurrentStep) & " - " & state
    End Sub

    Public Sub StartNextStep()
        Dispatcher.Invoke(Sub()
                              CurrentStep += 1
                              ShowCurrentStep("running")
                          End Sub)
    End Sub

    Public Sub FinishCurrentStep()
        Dispatcher.Invoke(Sub() ShowCurrentStep("done"))
    End Sub

    ''' <summary>
    ''' The next step's option is off: it is shown skipped and becomes the current one.
    ''' </summary>
    Public Sub SkipNextStep()
        Dispatcher.Invoke(Sub()
                              CurrentStep += 1
                              ShowCurrentStep("skipped")
                          End Sub)
    End Sub

    Public Sub CurrentStepFailed(ByVal message As String, ByVal details As String)
        Dispatcher.Invoke(Sub()
                              ShowCurrentStep("failed")
                              MessageText.Text = message & vbCrLf & vbCrLf & details
                              CloseButton.IsEnabled = True
                          End Sub)
    End Sub

    Public Sub Success()
        Dispatcher.Invoke(Sub()
                              MessageText.Text = "The new ROM was written."
                              CloseButton.IsEnabled = True
                          End Sub)
    End Sub

    Private Sub ButtonClick_Close(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Close()
    End Sub
End Class
