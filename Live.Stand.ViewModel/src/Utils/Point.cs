/*
 * Holds a mutable two-dimensional coordinate as a pair of doubles.
 */
namespace Live.Stand.ViewModel.Utils
{
    public class Point
    {
        public Point(double x, double y)
        {
            X = x;
            Y = y;
        }

        public double X { get; set; }

        public double Y { get; set; }
    }
}
