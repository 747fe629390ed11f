namespace BrileTra;

/// <summary>A module of the app whose use is granted per role.</summary>
public enum ModuleFunctionTag
{
    Billing,
}
