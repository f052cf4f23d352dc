namespace ADFinder
{
    /// <summary>
    /// Enable/Disable Back/Next tab
    /// </summary>
    /// <param name="szButtonName">"Back" or "Next" ( or "Save" when 'MorePage' is shown)</param>
    public delegate void ActivatePageDelegate (string szButtonName);

}
