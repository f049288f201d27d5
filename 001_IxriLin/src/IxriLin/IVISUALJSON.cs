/*
 * Sets the contract for types that produce a string through json().
 */
using System;
using IxriLin.Comet;

namespace IxriLin
{
    public interface IVISUALJSON
    {
        String json();
    }
}
