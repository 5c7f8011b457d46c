Namespace Components.Interfaces

    ''' <summary>Implemented by the main application's MDI parent form, which Controller hands out as FormController.</summary>
    Public Interface IFormController
    End Interface

End Namespace
