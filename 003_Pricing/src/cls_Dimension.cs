/*
 * Pairs a text description with a double-precision value, both publicly writable.
 */
using System;

namespace Pricing
{
    public class cls_Dimension
    {
        public string Description;

        public Double Value;

        public cls_Dimension()
        {
        }
    }
}
