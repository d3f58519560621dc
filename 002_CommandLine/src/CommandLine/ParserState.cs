using System;

namespace CommandLine
{
    /// <summary>
    /// What an argument parser tells the loop after one token.
    /// </summary>
    [Flags]
    internal enum ParserState
    {
        Success = 0x01,
        MoveOnNextToken = 0x02,
        Stop = 0x04
    }
}
