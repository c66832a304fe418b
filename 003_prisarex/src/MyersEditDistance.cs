using System;
using trig;


namespace prisarex {
  /// <summary>
  /// Myers Edit Distance (bit-vector algorithm)
  /// 
  /// @see http://www.codeproject.com/Articles/13525/Fast-memory-efficient-Levenshtein-algorithm
  /// </summary>
  public class MyersEditDistance : TLevenshteinDistance {
    /// <summary>
    /// Bit masks indexed by character code: bit i is set where s2[i] equals that character. Entries
    /// are cleared after each call so the array can be reused.
    /// </summary>
    private UInt32[] PEq;

    public MyersEditDistance(bool ignoreCase, bool removeWhitespace)
      : base(ignoreCase, removeWhitespace) {
      // Size 0xFFFE covers char codes up to 0xFFFD only; a char of 0xFFFE or 0xFFFF would index
      // past the end.
      PEq = new UInt32[0xFFFE];
    }

    /// <summary> Myers Adapted Levenshtein algorithm.
    /// Requires s1.Length <= 32 and s2.Length <= 32
    /// </summary>
    private int CalcMyersEditDistance(string s1, string s2) {
      // pattern= s2
      UInt32 VP, VN,// VP= VerticalPositive, VN= VerticalNegative
        D0, HN, HP, X; // D0= diagonal zero, HN= HorizontalNegative, HP= HorizontalPositive, X= shifted row

      Int32 currDist = s2.Length;
      UInt32 mask;

      // VP= full 1s
      VP = 0xFFFFFFFF;
      VN = 0;

      // PEq defines character equality (innermost cycle depends on it)
      mask = 0x00000001;
      for (int i = 0; i < s2.Length; i++) {
        PEq[s2[i]] |= mask;
        mask <<= 1;
      }

      // Selects the bit of the last pattern character; the 64-bit shift keeps a length of 32 from
      // overflowing. Example: length 5 gives 0x10.
      mask = (UInt32)((UInt64)0x00000001 << (s2.Length - 1));
      for (int i = 0; i < s1.Length; i++) {
        // PEq should contain flags for each character of pattern in s2 for the iteration
        D0 = (PEq[s1[i]] | VN);
        // The addition carries matches along runs of VP bits, which is what makes each row a
        // constant number of word operations.
        D0 = ((VP + (D0 & VP)) ^ VP) | D0;
        HN = VP & D0;
        HP = VN | ~(VP | D0);

        //shifted row
        X = (HP << 1) | 1;

        VN = X & D0;
        VP = (HN << 1) | ~(X | D0);

        // Check for the additional distance
        if ((HP & mask) != 0) currDist++;
        else if ((HN & mask) != 0) currDist--;
      }

      // reset char array (for reuse)
      for (int i = 0; i < s2.Length; i++) PEq[s2[i]] = 0;

      return currDist;
    }

    /// <summary> The basic method to calculate string difference.</summary>
    public override int CalcDistance(string s1, string s2, int dmax) {
      int m = s1.Length;
      int n = s2.Length;

      if (m_removeWhitespace) {
        s1 = TString.Whitespace.Replace(s1, string.Empty);
        s2 = TString.Whitespace.Replace(s2, string.Empty);
      }

      // Lengths are re-read because whitespace removal may shorten the strings.
      m = s1.Length;
      n = s2.Length;

      // If one of them is empty, the other's length is our distance, because we need all those insertions
      if(m == 0) return n;
      if(n == 0) return m;

      // If smallest possible difference is bigger than dmax we can return dmax+1 (which acts like 'infinite')
      if(dmax > 0 && Math.Abs(m - n) > dmax) return dmax + 1;

      // Whether we distinguish Upper- and Lowercase
      if(m_ignoreCase) {
        s1 = s1.ToLower();
        s2 = s2.ToLower();
      }

      int result;

      // The bit-vector algorithm handles strings of up to 32 characters
      if (n > m) {
        if (n > 32) result = base.CalcDistance(s2, s1, dmax);
        else result = CalcMyersEditDistance(s2, s1);
      } else {
        if (m > 32) result = base.CalcDistance(s1, s2, dmax);
        else result = CalcMyersEditDistance(s1, s2);
      }

      // The bit-vector path ignores dmax, so the cap is applied afterwards.
      if(dmax > 0 && result > dmax) return dmax + 1;
      return result;
    }
  }
}
