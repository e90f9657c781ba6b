/*
 * Declares the Initialize and Load events raised by view implementations.
 */
using System;

namespace TextLink_V3.View
{
    public interface IView
    {
        #region Ereignisse
        event EventHandler Initialize;
        event EventHandler Load;
        #endregion
    }
}
