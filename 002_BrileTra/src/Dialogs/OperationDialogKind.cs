namespace BrileTra.Dialogs;

/// <summary>What an operation dialog does: its primary button adds or saves.</summary>
public enum OperationDialogKind
{
    Create,
    Edit
}
