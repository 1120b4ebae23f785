namespace GaldaTix.Utils.Com
{
    /// <summary>
    /// Закрывает COM-объект перед его освобождением.
    /// </summary>
    public delegate void ComObjectCloseDelegate<T>(T comObject);
}
