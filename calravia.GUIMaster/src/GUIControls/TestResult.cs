namespace calravia.GUIMaster.GUIControls
{
    #region Aborted Management
    /// <summary>
    /// Gestione evento di Test finito
    /// </summary>
    delegate void TestEndedEventHandler(TestResult testResult, string testName);

    /// <summary>
    /// Tipologia di risultato del test
    /// </summary>
    enum TestResult
    {
        Ok,
        Ko,
        Aborted
    }
    #endregion
}
