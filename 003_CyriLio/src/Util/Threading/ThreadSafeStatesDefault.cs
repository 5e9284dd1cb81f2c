/*
 * Pins the generic state holder to DefaultThreadSafeStates, starting in Active unless told
 * otherwise.
 */
namespace CyriLio.Util.Threading;

public class ThreadSafeStatesDefault(
    DefaultThreadSafeStates initialState = DefaultThreadSafeStates.Active)
    : ThreadSafeStates<DefaultThreadSafeStates>(initialState)
{
}
