namespace CommandLine
{
    /// <summary>
    /// Two values that belong together.
    /// </summary>
    public sealed class Pair<TLeft, TRight>
    {
        public Pair(TLeft left, TRight right)
        {
            this.Left = left;
            this.Right = right;
        }
        public TLeft Left { get; private set; }
        public TRight Right { get; private set; }
    }
}
