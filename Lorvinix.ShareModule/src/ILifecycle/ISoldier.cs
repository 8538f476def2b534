/*
 * Declares a disposable lifecycle contract with init and run results and a read-only halt flag.
 */
using System;
using Lorvinix.ShareModule;

namespace Lorvinix.ShareModule.ILifecycle
{
    public interface ISoldier: IDisposable
    {
        HandleResult init();

        bool mHalt { get; }

        HandleResult run();
    }
}
