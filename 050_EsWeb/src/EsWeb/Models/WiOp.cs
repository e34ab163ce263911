namespace EsWeb.Models
{
    /// <summary>What a form is opened for (MbFormController.ShowForm's op): 0 to view, 1 to deal with the work item.</summary>
    public enum WiOp
    {
        View = 0
    }
}
