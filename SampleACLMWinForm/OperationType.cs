namespace SampleACLMWinForm
{
    /// <summary>
    /// The ACLM job the sample form is running; None when it is idle.
    /// </summary>
    public enum OperationType
    {
        None,
        Detect,
        UpdateApp,
        UpdateObj,
        UpdateAndDetect
    }
}
