/*
 * Lazily creates the single SingletonService, a polling handler whose next handler is a new
 * AuthorizingHandler. Creation uses a double-checked test under Messaging.MessageHandler.SyncLock,
 * so concurrent first calls build one instance.
 */
using System.Runtime.CompilerServices;
// ==================================================
namespace Singletons
{
    /// <summary>
    /// Sealed with a private constructor, so GetInstance2 is the only way to get an instance.
    /// </summary>
    internal sealed class SingletonService : Polling.PollingHandler
    {
        // ==================================================
        // VARIABLES
        // ==================================================
        private static SingletonService instance;
        // ==================================================
        // Current instance
        [MethodImpl(MethodImplOptions.NoInlining)]
        private SingletonService()
        {
            // Assigns a new AuthorizingHandler to the inherited NextHandler member.
            this.NextHandler = new ConnectionHandlers.AuthorizingHandler();
        }// SingletonService
        // ==================================================
        /// <summary>
        /// Creates a one-instance type, for assigning sessions to.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static SingletonService GetInstance2()
        {
            // double check
            if (instance != null) return instance;
            // lock this
            lock (Messaging.MessageHandler.SyncLock)
                // make one
                if (instance == null) instance = new SingletonService();
            // assign
            return instance;
        }// GetInstance2
        // ==================================================
    }// SingletonService
}
