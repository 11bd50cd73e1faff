Imports Bravovo.Framework.LoggingLayer
Imports System.Console

''' <summary>
''' ConsoleProcess class
''' </summary>
Public Class ConsoleProcess
    ''' <summary>
    ''' New constructor
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' initialisation function
    ''' </summary>
    ''' <param name="args">collection of user arguments</param>
    Public Sub Init(ByVal args() As String)
        ' Placeholder step that only reports it is empty. No method here is Overridable, so a
        ' derived class can replace one only by shadowing it.
        ConsoleHelper.ConsoleWrite("Init function is empty", False)
    End Sub

    ''' <summary>
    ''' Function that is called during User input processing
    ''' </summary>
    ''' <param name="input_">user input line</param>
    Public Sub PreProcess(ByRef input_ As String)
        ' input_ is ByRef, but this step leaves it unchanged.
        ConsoleHelper.ConsoleWrite("PreProcess function is empty", False)
    End Sub

    ''' <summary>
    ''' User function that is called during Input processing
    ''' </summary>
    ''' <param name="input_">input string containing valid python code</param>
    ''' <param name="engine_">reference to an initialised app engine</param>
    ''' <returns>return true if processing is done and ready to exit false to continue input processing or the exit boolean what you want</returns>
    Public Function Process(ByVal input_ As String, ByRef engine_ As Object) As Boolean
        ' With no Return statement this yields False, which by the contract above means input
        ' processing continues.
        ConsoleHelper.ConsoleWrite("Process function is empty", False)
    End Function

    ''' <summary>
    ''' User function that is called during Output processing
    ''' </summary>
    ''' <param name="output_">text to be printed on the screen</param>
    ''' <param name="engine_">reference to an initialised app engine</param>
    ''' <returns>true if you want your text displayed or false to avoid the base text to be displayed (a preceding call your own display to avoided displaying)</returns>
    Public Function ProcessOutput(ByVal output_ As String, ByRef engine_ As Object) As Boolean
        ' Also yields False, which by the contract above keeps the base text from being
        ' displayed.
        ConsoleHelper.ConsoleWrite("ProcessOutput function is empty", False)
    End Function

    ''' <summary>
    ''' User help process function
    ''' </summary>
    Public Sub DisplayHelp()
        ConsoleHelper.ConsoleWrite("DisplayHelp function is empty", False)
    End Sub

End Class
