/*
 * Converts the typed pass-through command shapes (non-data, send-to-drive and read-from-drive,
 * each with 28-bit or 48-bit registers) into one AcsCommand description. Each overload copies the
 * caller's input registers into the register field for its width and sets Is48Bits to match. It
 * also picks the transfer direction and fills the unused buffer side with a new EmptyBuffer.
 */
namespace CyriLio.Acs;

internal static class CommandFactory
{
    /// <summary>
    /// Non-data commands carry no payload, so both buffer type arguments are EmptyBuffer and only
    /// the 28-bit register field is assigned.
    /// </summary>
    public static PassThrough.AcsCommand<PassThrough.EmptyBuffer, PassThrough.EmptyBuffer> FromCommand(PassThrough.Command_28 TheCommand)
    => new ()
    {
        Is48Bits = false,
        CommandType = PassThrough.AcsCommand<PassThrough.EmptyBuffer, PassThrough.EmptyBuffer>.CommandTypes.NonData,
        InRegisters_28 = TheCommand.InRegisters,
        InBuffer = new (),
        OutBuffer = new ()
    };

    public static PassThrough.AcsCommand<PassThrough.EmptyBuffer, PassThrough.EmptyBuffer> FromCommand(PassThrough.Command_48 TheCommand)
    => new ()
    {
        Is48Bits = true,
        CommandType = PassThrough.AcsCommand<PassThrough.EmptyBuffer, PassThrough.EmptyBuffer>.CommandTypes.NonData,
        InRegisters_48 = TheCommand.InRegisters,
        InBuffer = new (),
        OutBuffer = new ()
    };

    /// <summary>
    /// The caller's buffer becomes InBuffer, whose type must implement IToNative, while OutBuffer
    /// is an empty placeholder.
    /// </summary>
    public static PassThrough.AcsCommand<InBufferType, PassThrough.EmptyBuffer> FromInCommand<InBufferType>(
        PassThrough.InCommand_28<InBufferType> TheInCommand
    )
    where InBufferType : struct, Interfaces.IToNative
    => new ()
    {
        // Is48Bits false goes with assigning InRegisters_28; the 48-bit overloads change both
        // together.
        Is48Bits = false,
        CommandType = PassThrough.AcsCommand<InBufferType, PassThrough.EmptyBuffer>.CommandTypes.SendToDrive,
        InRegisters_28 = TheInCommand.InRegisters,
        InBuffer = TheInCommand.Buffer,
        OutBuffer = new ()
    };

    public static PassThrough.AcsCommand<InBufferType, PassThrough.EmptyBuffer> FromInCommand<InBufferType>(
        PassThrough.InCommand_48<InBufferType> TheInCommand
    )
    where InBufferType : struct, Interfaces.IToNative
    => new ()
    {
        Is48Bits = true,
        CommandType = PassThrough.AcsCommand<InBufferType, PassThrough.EmptyBuffer>.CommandTypes.SendToDrive,
        InRegisters_48 = TheInCommand.InRegisters,
        InBuffer = TheInCommand.Buffer,
        OutBuffer = new ()
    };

    /// <summary>
    /// Read commands reverse the roles: the caller's buffer becomes OutBuffer, constrained to
    /// IFromNative instead of IToNative, and InBuffer is empty.
    /// </summary>
    public static PassThrough.AcsCommand<PassThrough.EmptyBuffer, OutBufferType> FromOutCommand<OutBufferType>(
        PassThrough.OutCommand_28<OutBufferType> TheOutCommand
    )
    where OutBufferType : struct, Interfaces.IFromNative
    => new ()
    {
        Is48Bits = false,
        CommandType = PassThrough.AcsCommand<PassThrough.EmptyBuffer, OutBufferType>.CommandTypes.ReadFromDrive,
        InRegisters_28 = TheOutCommand.InRegisters,
        InBuffer = new (),
        OutBuffer = TheOutCommand.Buffer
    };

    public static PassThrough.AcsCommand<PassThrough.EmptyBuffer, OutBufferType> FromOutCommand<OutBufferType>(
        PassThrough.OutCommand_48<OutBufferType> TheOutCommand
    )
    where OutBufferType : struct, Interfaces.IFromNative
    => new ()
    {
        Is48Bits = true,
        CommandType = PassThrough.AcsCommand<PassThrough.EmptyBuffer, OutBufferType>.CommandTypes.ReadFromDrive,
        InRegisters_48 = TheOutCommand.InRegisters,
        InBuffer = new (),
        OutBuffer = TheOutCommand.Buffer
    };
}
