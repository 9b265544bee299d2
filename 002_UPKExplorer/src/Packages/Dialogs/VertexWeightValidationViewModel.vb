' Builds the text and choices for a dialog shown when the vertex weights read from an FBX file
' need attention. The constructor picks one of four cases from the VertexWeightStat flags and
' fills a title and caption for up to three options: import as is, normalize, or assign the
' remainder to the root. A Nothing title hides an option through the Can* properties. The three
' Is* properties act as a radio group: setting one to True clears the others through their own
' setters. Each change rebuilds the dropped-weights warning from the unsupported count that fits
' that option.
Imports System.Linq
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.FBX

Namespace Packages.Dialogs

    Public Class VertexWeightValidationViewModel
        Inherits CancellableDialogViewModelBase


        ''' <summary>
        ''' Weight statistics from the FBX. The constructor reads them to choose a case, and the
        ''' option setters read them again to size the warning.
        ''' </summary>
        Private ReadOnly _stats As VertexWeightStat
        ''' <summary>
        ''' Per-vertex weight limit that is quoted in both the caption and the dropped-weights
        ''' warning.
        ''' </summary>
        Private ReadOnly _maxSupportedWeightCount As Integer

        ''' <summary>
        ''' Backing fields for the three options. After any setter runs, at most one of them is
        ''' True.
        ''' </summary>
        Private _isDirectImport As Boolean
        Private _isNormalize As Boolean
        Private _isAssignToRoot As Boolean

        ''' <summary>
        ''' supportsExtraWeights changes only the caption wording in the case where a vertex has too
        ''' many weights.
        ''' </summary>
        Public Sub New(stats As VertexWeightStat, maxSupportedWeightCount As Integer, supportsExtraWeights As Boolean)
            ' _stats must be assigned before any Is* setter runs below, because those setters read
            ' it to build the warning.
            _stats = stats
            _maxSupportedWeightCount = maxSupportedWeightCount
            ' The cases are tested in order and the first flag that matches wins. Stats that match
            ' none of the three flags fall through to the not-normalized case.
            If stats.IsStaticMeshImport Then
                _Title = "Vertex weights not found in FBX file"
                _Caption = "This can be due to static mesh import or incompatible FBX format."
                _AssignToRootTitle = "All weights will be assigned to the root node"
                _AssignToRootCaption = "The mesh will not be animated."
                ' A Nothing title disables that option, so in this case only assign-to-root is
                ' offered and HasMultipleChoices is False.
                _NormalizeTitle = Nothing
                _NormalizeCaption = Nothing
                _ImportAsIsTitle = Nothing
                _ImportAsIsCaption = Nothing

                ' This assigns through the property rather than the field, so the setter also
                ' fills DropedWeightsMessage from UnsupportedWeightCountWithAssignRemainderToRoot
                ' when the dialog first opens.
                IsAssignToRoot = True

            ElseIf stats.CanBeNormalizedBlenderMissingRootWeights Then
                _Title = "Vertex weights missing from FBX file"
                ' For example, 120 under-weighted vertices out of 1000 gives the text "FBX has
                ' 120/1000 vertices with a total weight less than 1."
                _Caption = $"FBX has {stats.UnderWeight.Count}/{stats.Count} vertices with a total weight less than 1."
                _Caption &= Environment.NewLine & $"Total weight per vertex ranges from {stats.MinWeight} to {stats.MaxWeight}."
                _Caption &= Environment.NewLine & "This can be due to weights not being normalized, or Blender not exporting the weights assigned to the root node."
                _ImportAsIsTitle = "Import weights as is"
                _ImportAsIsCaption = "This is not recommended but you might have a valid use case..."
                _NormalizeTitle = "Normalize all weights"
                _NormalizeCaption = "This is recommended if you modified the weights and there are no weights assigned to the root node."
                ' The note about invisible vertices is added only when some vertices carry no
                ' weight at all.
                If stats.Weightless.Count > 0 Then
                    _NormalizeCaption &= Environment.NewLine & $"{stats.Weightless.Count} vertices will have no weights and won't be visible ingame."
                End If
                _AssignToRootTitle = "Assign remainder weights to the root node"
                _AssignToRootCaption = "This is recommended if you used blender and didn't modify the weights in any way."
                ' All three options are available here, and assign-to-root is preselected.
                IsAssignToRoot = True
            ElseIf stats.IsNormalizedWithUnsupportedWeights Then
                _Title = "Max weight count per vertex exceeded"
                _Caption = $"FBX has {stats.UnsupportedWeightCount}/{stats.Count} vertices with more than {maxSupportedWeightCount} weights (as many as {stats.MaxWeightCount} weights per vertex)."
                ' Both branches quote the same limit; the flag only decides which sentence
                ' explains it.
                If supportsExtraWeights Then
                    _Caption &= Environment.NewLine & $"UPK Explorer does not support more than {maxSupportedWeightCount} weights per vertex for now."
                Else
                    _Caption &= Environment.NewLine & $"This game does not support more than {maxSupportedWeightCount} weights per vertex."
                End If
                ' No root option is offered when a vertex has too many weights; only the two
                ' drop-extra-weights choices remain.
                _AssignToRootTitle = Nothing
                _AssignToRootCaption = Nothing
                _ImportAsIsTitle = "Drop extra weights and leave the rest as is"
                _ImportAsIsCaption = "This is not recommended as this will result in weights not being normalized."
                _NormalizeTitle = "Drop extra weights and normalize the remainder"
                _NormalizeCaption = "Depending on how much is droped, your mesh might have animation problems ingame."
                IsNormalize = True

            Else
                ' Fallback case: some vertices have a total weight other than 1. Import-as-is and
                ' normalize are offered, with normalize preselected.
                _Title = "Vertex weights are not normalized"
                _Caption = $"FBX has {stats.InvalidWeightCount}/{stats.Count} vertices with a weight not equal to 1:"
                _Caption &= Environment.NewLine & $"Total weight per vertex ranges from {stats.MinWeight} to {stats.MaxWeight}."
                _Caption &= Environment.NewLine & "It is recommended to normalize the weights before importing, especially if Blender was used and some weights are assigned to the root node."
                _ImportAsIsTitle = "Import weights as is"
                _ImportAsIsCaption = "This is not recommended but you might have a valid use case..."
                _NormalizeTitle = "Normalize all weights"
                _NormalizeCaption = "This is recommended if you modified the weights and there are no weights assigned to the root node."
                If stats.Weightless.Count > 0 Then
                    _NormalizeCaption &= Environment.NewLine & $"{stats.Weightless.Count} vertices will have no weights and won't be visible ingame."
                End If
                _AssignToRootTitle = Nothing
                _AssignToRootCaption = Nothing
                IsNormalize = True

            End If
        End Sub

        Private _Title As String
        Public ReadOnly Property Title As String
            Get
                Return _Title
            End Get
        End Property

        Private _Caption As String
        Public ReadOnly Property Caption As String
            Get
                Return _Caption
            End Get
        End Property

        Private _DefaultAction As String
        Public ReadOnly Property DefaultAction As String
            Get
                Return _DefaultAction
            End Get
        End Property

        Public Property IsDirectImport As Boolean
            Get
                Return _isDirectImport
            End Get
            Set(value As Boolean)
                ' The equality guard skips notifications and warning rebuilds when the value does
                ' not change. Other options are cleared only when this one becomes True, so the
                ' chain of setters never goes deeper than one level.
                If value <> _isDirectImport Then
                    _isDirectImport = value
                    If value Then
                        IsNormalize = False
                        IsAssignToRoot = False
                    End If
                    OnPropertyChanged(NameOf(IsDirectImport))
                    ' When another option's setter clears this one, this rebuild runs first and
                    ' the selecting setter's rebuild runs last, so the final warning always
                    ' matches the selected option.
                    UpdateDropedWeightsMessage(_stats.UnsupportedWeightCount)
                End If
            End Set
        End Property

        Public Property IsNormalize As Boolean
            Get
                Return _isNormalize
            End Get
            Set(value As Boolean)
                If value <> _isNormalize Then
                    _isNormalize = value
                    If value Then
                        IsDirectImport = False
                        IsAssignToRoot = False
                    End If
                    OnPropertyChanged(NameOf(IsNormalize))
                    ' Normalizing, like importing as is, warns based on the plain count of
                    ' vertices over the limit.
                    UpdateDropedWeightsMessage(_stats.UnsupportedWeightCount)
                End If
            End Set
        End Property

        Public Property IsAssignToRoot As Boolean
            Get
                Return _isAssignToRoot
            End Get
            Set(value As Boolean)
                If value <> _isAssignToRoot Then
                    _isAssignToRoot = value
                    If value Then
                        IsDirectImport = False
                        IsNormalize = False
                    End If
                    OnPropertyChanged(NameOf(IsAssignToRoot))
                    ' Assigning to the root uses a separate count that the stats compute for the
                    ' remainder-to-root case, so this warning can differ from the other two
                    ' options.
                    UpdateDropedWeightsMessage(_stats.UnsupportedWeightCountWithAssignRemainderToRoot)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Counts the options that are available. The static-mesh case yields 1, so this is False;
        ''' the missing-root-weights case yields 3, so this is True.
        ''' </summary>
        Public ReadOnly Property HasMultipleChoices As Boolean
            Get
                Return (If(CanImportAsIs, 1, 0) + If(CanAssignToRootNode, 1, 0) + If(CanNormalize, 1, 0)) > 1
            End Get
        End Property

        Private _ImportAsIsTitle As String
        Public ReadOnly Property ImportAsIsTitle As String
            Get
                Return _ImportAsIsTitle
            End Get
        End Property

        Private _ImportAsIsCaption As String
        Public ReadOnly Property ImportAsIsCaption As String
            Get
                Return _ImportAsIsCaption
            End Get
        End Property

        ''' <summary>
        ''' An option is offered exactly when the constructor gave it a non-empty title; this same
        ''' rule applies to CanAssignToRootNode and CanNormalize.
        ''' </summary>
        Public ReadOnly Property CanImportAsIs As Boolean
            Get
                Return Not String.IsNullOrEmpty(ImportAsIsTitle)
            End Get
        End Property

        Private _AssignToRootTitle As String
        Public ReadOnly Property AssignToRootTitle As String
            Get
                Return _AssignToRootTitle
            End Get
        End Property

        Private _AssignToRootCaption As String
        Public ReadOnly Property AssignToRootCaption As String
            Get
                Return _AssignToRootCaption
            End Get
        End Property

        Public ReadOnly Property CanAssignToRootNode As Boolean
            Get
                Return Not String.IsNullOrEmpty(AssignToRootTitle)
            End Get
        End Property

        Private _NormalizeTitle As String
        Public ReadOnly Property NormalizeTitle As String
            Get
                Return _NormalizeTitle
            End Get
        End Property

        Private _NormalizeCaption As String
        Public ReadOnly Property NormalizeCaption As String
            Get
                Return _NormalizeCaption
            End Get
        End Property

        Public ReadOnly Property CanNormalize As Boolean
            Get
                Return Not String.IsNullOrEmpty(NormalizeTitle)
            End Get
        End Property

        ''' <summary>
        ''' This value is derived from the message and has no field of its own, so
        ''' UpdateDropedWeightsMessage raises change notifications for both.
        ''' </summary>
        Public ReadOnly Property HasDroppedWeights As Boolean
            Get
                Return Not String.IsNullOrEmpty(DropedWeightsMessage)
            End Get
        End Property

        Private _DropedWeightsMessage As String
        Public ReadOnly Property DropedWeightsMessage As String
            Get
                Return _DropedWeightsMessage
            End Get
        End Property

        ''' <summary>
        ''' The open command is always enabled; this dialog has no input that must be checked first.
        ''' </summary>
        Protected Overrides Function OpenCommandCanExecute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' With unsupportedCount 5 and a limit of 4, the message begins "5 vertices have more than
        ''' 4 weights". A count of zero or less sets the message to Nothing, which hides the
        ''' warning.
        ''' </summary>
        Private Sub UpdateDropedWeightsMessage(unsupportedCount As Integer)
            If unsupportedCount > 0 Then
                _DropedWeightsMessage = $"{unsupportedCount} vertices have more than {_maxSupportedWeightCount} weights. Extra weights will have to be droped."
                _DropedWeightsMessage &= Environment.NewLine & "This might result in animation issues ingame."
            Else
                _DropedWeightsMessage = Nothing
            End If
            OnPropertyChanged(NameOf(DropedWeightsMessage))
            OnPropertyChanged(NameOf(HasDroppedWeights))
        End Sub
    End Class
End Namespace
