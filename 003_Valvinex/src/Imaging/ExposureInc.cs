/*
 * Steps an exposure time up or down by a factor of 2 to the power IncVal (the square root of 2 by
 * default) and keeps it between MinExp and MaxExp. A result close to a listed reference value is
 * snapped onto that value.
 */
using System;

namespace Valvinex.Imaging
{
    public class ExposureInc
    {
        double maxExp;
        double minExp;
        double incVal = Math.Pow(2, 0.5);

        const double xOver = 0.0625;
        double[] refVal = { 0.001, xOver, 1, 11.3136, 15, 60, 678.8225, 900 };



        public ExposureInc()
        {
            maxExp = 3600;
            minExp = 0.0001;

        }

        public double MaxExp
        {
            get { return maxExp; }
            set { maxExp = value; }
        }

        public double MinExp
        {
            get { return minExp; }
            set { minExp = value; }
        }

        public double IncVal
        {
            get { return Math.Log(incVal, 2.0); }
            set { incVal = Math.Pow(2,value ); }
        }



        public double incExp( double exp)
        {
            if (exp < minExp)
                exp = minExp;

            exp *= incVal;

            if (exp < minExp * 2)
                exp = minExp * 2;

            if (exp > maxExp)
                exp = maxExp;

            // A reference value above the maximum is not snapped onto.
            exp = Math.Min(fixVal(exp), maxExp);

            return exp;
        }

        public double decExp( double exp)
        {
            exp /= incVal;

            if (exp < minExp * 1.5)
                exp = minExp;
            exp = fixVal(exp);
            return exp;
        }


        private double fixVal( double exp)
        {
            for (int i = 0; i < refVal.GetLength(0); i++)
            {
                // A value snaps when it lies within half the gap between a reference and that
                // reference divided by the factor. Example with factor 1.414: the window around 15
                // is (15 - 10.61) / 2 = 2.2, so 16 becomes 15.
                if (Math.Abs(exp - refVal[i]) < (refVal[i] - (refVal[i] / incVal)) / 2)
                {
                    exp = refVal[i];
                    break;
                }
            }
            return exp;
        }
    }

}
