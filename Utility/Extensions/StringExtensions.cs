/*
 * Small string helpers for wrapping text in delimiters, comparing without regard to case, removing
 * substrings or whitespace, splitting on a character test, checking the first character and
 * numbering duplicate names. The methods are independent static extensions with no shared state,
 * and each returns either a new string or the input itself.
 */
using CommunityToolkit.HighPerformance;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Utility.Extensions
{
    public static class StringExtensions
    {
        public static string InSingleQuotes(this string x)
        {
            return $"'{x}'";
        }

        public static string InDoubleQuotes(this string x)
        {
            return $"\"{x}\"";
        }

        public static string InParentheses(this string x)
        {
            return $"({x})";
        }

        public static string InSquareBrackets(this string x)
        {
            return $"[{x}]";
        }

        public static string InCurlyBraces(this string x)
        {
            return $"{{{x}}}";
        }

        public static string InSpaces(this string x)
        {
            return $" {x} ";
        }

        public static bool RoughlyEquals(this string x, string other)
        {
            // Ordinal and case-insensitive; two nulls compare equal.
            return string.Equals(x, other, StringComparison.OrdinalIgnoreCase);
        }

        public static bool RoughlyStartsWith(this string x, string other)
        {
            return x.StartsWith(other, StringComparison.OrdinalIgnoreCase);
        }

        public static bool RoughlyEndsWith(this string x, string other)
        {
            return x.EndsWith(other, StringComparison.OrdinalIgnoreCase);
        }

        public static string RemoveFirstInstance(this string input, string instanceToRemove)
        {
            // Ordinal search, so only exact character matches are removed; with no match the input
            // is returned as it is.
            var index = input.IndexOf(instanceToRemove, StringComparison.Ordinal);

            var retn = index < 0 ? input : input.Remove(index, instanceToRemove.Length);

            return retn;
        }

        public static string RemoveLastInstance(this string input, string instanceToRemove)
        {
            // Acts only on a trailing occurrence, so "a.txt.txt" loses one ".txt" and becomes
            // "a.txt", while "a.txt.bak" is unchanged. EndsWith and LastIndexOf here use
            // culture-sensitive comparison.
            if (input.EndsWith(instanceToRemove))
            {
                input = input.Substring(0, input.LastIndexOf(instanceToRemove));
            }

            return input;
        }

        public static string StripWhitespace(this string s)
        {
            // The first pass counts the characters to keep, so the original instance is returned
            // when there is no whitespace and the array is sized exactly otherwise.
            int len = 0;

            for (int i = 0; i < s.Length; i++)
            {
                if (!char.IsWhiteSpace(s[i]))
                {
                    len += 1;
                }

            }

            if (len == s.Length)
            {
                return s;
            }

            char[] chars = new char[len];
            int j = 0;
            for (int i = 0; i < s.Length; i++)
            {
                if (!char.IsWhiteSpace(s[i]))
                {
                    chars[j++] = s[i];
                }
            }

            return new string(chars);
        }

        public static string Tail(this string x, int charCount)
        {
            // A charCount at or above the length returns the whole string.
            if (x.Length <= charCount)
            {
                return x;
            }

            return x.Substring(x.Length - charCount, charCount);
        }

        /// <summary>
        /// Splits wherever controller returns true, dropping the separator. Adjacent separators
        /// give empty pieces, and at least one piece is always produced: "a,,b" gives "a", "", "b",
        /// and "a," gives "a", "". Pieces are produced lazily as the result is enumerated.
        /// </summary>
        public static IEnumerable<string> Split(this string str, Func<char, bool> controller)
        {
            int nextPiece = 0;

            for (int c = 0; c < str.Length; c++)
            {
                if (controller(str[c]))
                {
                    yield return str.Substring(nextPiece, c - nextPiece);
                    nextPiece = c + 1;
                }
            }

            yield return str.Substring(nextPiece);
        }

        public static string TrimMatchingQuotes(this string input, char quote)
        {
            // Removes one matching pair only, and only when the quote is at both ends; a single
            // quote character on its own is left alone.
            if ((input.Length >= 2) &&
                (input[0] == quote) && (input[input.Length - 1] == quote))
                return input.Substring(1, input.Length - 2);

            return input;
        }

        public static bool StartsWithNumeric(this string s)
        {
            if (s == null)
                throw new ArgumentNullException("s");

            if (s.Length == 0)
                return false;

            // Only the ASCII digits 0 to 9 count.
            if (s[0] >= '0' && s[0] <= '9')
                return true;

            return false;
        }

        public static bool StartsWithLetter(this string s)
        {
            if (s == null)
                throw new ArgumentNullException("s");

            if (s.Length == 0)
                return false;

            // Only ASCII letters count; accented and other letters return false.
            if ((s[0] >= 'A' && s[0] <= 'Z') ||
                (s[0] >= 'a' && s[0] <= 'z'))
                return true;

            return false;
        }

        public static bool RoughlyContains(this IList<string> list, string element)
        {
            for (int i = 0; i < list.Count; i++)
            {
                if (list[i].RoughlyEquals(element))
                {
                    return true;
                }
            }

            return false;
        }

        public static string ReduceWhitespace(this string value)
        {
            var sb = new StringBuilder();

            // Keeps the first character of each whitespace run and drops the rest, so "a \t b"
            // becomes "a b" and "a\t b" keeps its tab. Leading and trailing whitespace is reduced,
            // not trimmed.
            bool lastWasWhitespace = false;
            for (int i = 0; i < value.Length; i++)
            {
                if (char.IsWhiteSpace(value[i]))
                {
                    if (lastWasWhitespace)
                    {
                        continue;
                    }

                    lastWasWhitespace = true;
                }
                else
                {
                    lastWasWhitespace = false;
                }

                sb.Append(value[i]);
            }

            return sb.ToString();
        }

        public static string AssignNameADuplicateNumber(this string name)
        {
            // Expects a non-empty name. For "File (2)" the scan back from ')' collects "2" and
            // stops at '(' (index 5); the parse succeeds, so the name is cut to "File" and " (3)"
            // is appended. "File" and "File (x)" fail this path and get " (1)" appended.
            if (name[name.Length - 1] == ')')
            {
                var index = name.Length - 2;
                string numString = "";
                while (index >= 0 && name[index] != '(')
                {
                    numString = numString.Insert(0, name[index].ToString());
                    index--;
                }
                if (!int.TryParse(numString, out int num))
                {
                    name += " (1)";
                }
                else
                {
                    // Removes the final suffix, with the space before it when there is one.
                    name = name.Remove(index > 0 && name[index - 1] == ' ' ? index - 1 : index);

                    name = name + $" ({num + 1})";
                }

            }
            else
            {
                name += " (1)";
            }

            return name;
        }
    }
}
