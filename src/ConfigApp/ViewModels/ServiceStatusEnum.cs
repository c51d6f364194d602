namespace ConfigApp.ViewModels
{
    /// <summary>
    /// Status of a node in the service tree; Root marks the tree's root.
    /// </summary>
    public enum ServiceStatusEnum
    {
        Active,
        Inactive,
        Stopped,
        Root
    }
}
