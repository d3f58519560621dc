namespace CommandLine
{
    /// <summary>
    /// Walks the argument array and lets a parser look at the token after the current one.
    /// </summary>
    internal sealed class StringArrayEnumerator
    {
        private readonly string[] _data;
        private int _index = -1;

        public StringArrayEnumerator(string[] value)
        {
            _data = value;
        }

        public string Current
        {
            get { return _data[_index]; }
        }

        /// <summary>
        /// The token after the current one, or null at the end.
        /// </summary>
        public string Next
        {
            get { return _index + 1 < _data.Length ? _data[_index + 1] : null; }
        }

        public bool MoveNext()
        {
            if (_index + 1 < _data.Length)
            {
                _index++;
                return true;
            }
            _index = _data.Length;
            return false;
        }
    }
}
