/*
 * Defines a disposable contract whose only member, init, reports its outcome as a HandleResult.
 */
using System;
using Lorvinix.ShareModule;

namespace Lorvinix.ShareModule
{
    public interface IArm: IDisposable
    {
        HandleResult init();
    }
}
