namespace csCode
{
    public class csUtils
    {
        /// <summary>
        /// Always returns the constant 5; callers may treat it as fixed.
        /// </summary>
        public static int Return5()
        {
            return 5;
        }
    }
}
