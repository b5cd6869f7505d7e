namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// Severity of a validity item.
    /// The parts name the same levels in different ways: the aliases have equal values.
    /// </summary>
    public enum Severity
    {
        Generic = 0,
        Warning = 1,
        Error = 2,
        Blocking = 3,

        #region Aliases

        Warnings = Warning,
        Errors = Error,
        ERROR = Error,
        Critic = Blocking,
        Bitter = Blocking

        #endregion
    }
}
