/*
 * Scores registered items against a search term, and builds word and prefix indexes over them.
 * Items are added as a title, subheading and payload. Search tokenizes the term with
 * SearchEngineHelpers, scores each token against the title and subheading of every enabled item,
 * and returns the non-zero results best first. Reindex rebuilds two maps from scratch: one from
 * whole words to the items containing them, and one from word prefixes to those whole words. The
 * helpers share one word-break rule and one ignore list, so tokens, indexed words and scored words
 * are all cut the same way.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Utility.Search;

public class SearchEngine<T> : ISearchEngine
{
    /// <summary>
    /// Search walks this list directly, so items added after Reindex are still searched.
    /// </summary>
    private List<SearchItem<T>> _searchItems = new();
    /// <summary>
    /// Maps each prefix to the whole indexed words that start with it; only Reindex builds it, and
    /// it is null until then.
    /// </summary>
    private Dictionary<string, HashSet<string>>? _partialStrings;
    /// <summary>
    /// Maps each indexed whole word to the set of items whose title or subheading contains it,
    /// keyed case-insensitively by DefaultStringComparer.
    /// </summary>
    private Dictionary<string, HashSet<SearchItem<T>>>? _fullStringMap = null;

    /// <summary>
    /// Multiplier on title matches, shared by every SearchEngine&lt;T&gt; instance; with the
    /// default 3, a full title hit outweighs a full subheading hit threefold.
    /// </summary>
    public static float TitleImportanceRatio { get; set; } = 3;

    public SearchEngine()
    {

    }

    public void Add(string title, string subhead, T payload)
    {
        var item = new SearchItem<T>();
        item.Title = title;
        item.Subheading = subhead;
        item.Payload = payload;
        Add(item);
    }

    public void Add(SearchItem<T> item)
    {
        _searchItems.Add(item);
    }

    public virtual void Initialize()
    {
    }

    /// <summary>
    /// The work is synchronous; the ValueTask only wraps a finished result. A null or empty term
    /// returns an empty list.
    /// </summary>
    public ValueTask<IEnumerable<ISearchResult>> Search(string searchTerm)
    {
        var results = new List<ISearchResult>();
        if (string.IsNullOrEmpty(searchTerm))
        {
            return ValueTask.FromResult<IEnumerable<ISearchResult>>(results);
        }

        // Tokens are distinct case-insensitively and never contain ignore words, so "The car CAR"
        // scores only "car", and only once.
        var tokens = SearchEngineHelpers.Tokenize(searchTerm);

        var len = _searchItems.Count;
        for (int i = 0; i < len; i++)
        {
            var item = _searchItems[i];
            // A null MakesSense delegate counts as true; an item whose delegate returns false is
            // left out entirely.
            if (item.MakesSense?.Invoke() ?? true)
            {
                float score = 0;
                foreach (var token in tokens)
                {
                    // Worked example: token "car" against title "Red Car" scores 1 × 3 = 3, and
                    // against subheading "Cart list" adds 3/4, giving 3.75.
                    score += SearchEngineHelpers.GetScore(token, item.Title) * TitleImportanceRatio;
                    score += SearchEngineHelpers.GetScore(token, item.Subheading);
                }

                // Items that match no token are dropped, so zero-score entries never reach the
                // caller.
                if (score != 0)
                {
                    results.Add(new SearchResult<T>()
                    {
                        Item = item,
                        Score = score
                    });
                }
            }
        }

        // Sorted highest score first; OrderByDescending is stable, so equal scores keep insertion
        // order.
        return ValueTask.FromResult<IEnumerable<ISearchResult>>(results.OrderByDescending(a => a.Score));
    }

    /// <summary>
    /// Rebuilds both maps from scratch, so words from earlier calls do not linger.
    /// </summary>
    public void Reindex()
    {
        // index words
        void AddWholeWords(SearchItem<T> searchItem, ReadOnlySpan<char> str)
        {
            // A value of -1 means no word is in progress; a word is recorded when a break
            // character ends it.
            int startIndex = -1;
            for (int i = 0; i < str.Length; i++)
            {
                var c = str[i];
                if (SearchEngineHelpers.IsWordBreak(c))
                {
                    if (startIndex != -1)
                    {
                        var len = i - startIndex;
                        var word = str.Slice(startIndex, len).ToString();
                        startIndex = -1;
                        // Words on the ignore list are never indexed.
                        if (!SearchEngineHelpers.ShouldIgnore(word))
                        {
                            HashSet<SearchItem<T>>? searchItems;
                            // A set per word keeps each item listed once, even if the word repeats
                            // in its title and subheading.
                            if (_fullStringMap!.TryGetValue(word, out searchItems))
                            {
                                searchItems.Add(searchItem);
                            }
                            else
                            {
                                searchItems = new HashSet<SearchItem<T>>();
                                searchItems.Add(searchItem);
                                _fullStringMap[word] = searchItems;
                            }
                        }
                    }
                }
                else if (startIndex == -1)
                {
                    startIndex = i;
                }
            }
        }

        // index prefixes
        _partialStrings = new(SearchEngineHelpers.DefaultStringComparer);
        _fullStringMap = new Dictionary<string, HashSet<SearchItem<T>>>(SearchEngineHelpers.DefaultStringComparer);
        var len = _searchItems.Count;
        for (int i = 0; i < len; i++)
        {
            var item = _searchItems[i];
            AddWholeWords(item, item.Title);
            AddWholeWords(item, item.Subheading);
        }

        foreach (var value in _fullStringMap)
        {
            var wholeWord = value.Key;
            // Prefixes run from length 1 up to two shorter than the word: "apple" yields "a", "ap"
            // and "app", while words of two or fewer characters add none.
            for (int j = 1; j < wholeWord.Length - 1; j++)
            {
                var key = wholeWord.Substring(0, j);
                if (_partialStrings.TryGetValue(key, out var existingResults))
                {
                    existingResults.Add(wholeWord);
                }
                else
                {
                    existingResults = new HashSet<string>(SearchEngineHelpers.DefaultStringComparer);
                    _partialStrings[key] = existingResults;
                    existingResults.Add(wholeWord);
                }
            }
        }
    }
}

public static class SearchEngineHelpers
{
    /// <summary>
    /// Public and settable; Tokenize and Reindex read it on each call, so changing it affects later
    /// token sets and indexes.
    /// </summary>
    public static StringComparer DefaultStringComparer = StringComparer.OrdinalIgnoreCase;

    /// <summary>
    /// Matched without regard to case, so "The" and "THE" are ignored too.
    /// </summary>
    private static readonly HashSet<string> IgnoreWordList = new(["the", "a", "it", "at", "when", "then", "in", "where", "why"], StringComparer.OrdinalIgnoreCase);

    public static bool IsWordBreak(char c)
    {
        // Hyphens, commas and other punctuation split words just as spaces do, so "red-car" holds
        // the two words "red" and "car".
        return char.IsWhiteSpace(c) || char.IsPunctuation(c) || char.IsSeparator(c) || char.IsControl(c);
    }

    /// <summary>
    /// Scores one token against the starts of the words in a string. For each word, the pattern
    /// must match from the word's first character, ignoring case. A same-length match scores 1, a
    /// longer word scores pattern length over word length, and the total over all words is
    /// returned.
    /// </summary>
    public static float GetScore(ReadOnlySpan<char> searchPattern, ReadOnlySpan<char> fullString)
    {
        if (ShouldIgnore(searchPattern))
        {
            return 0;
        }

        float finalScore = 0;
        int currentIndex = -1;
        bool wordMatch = false;
        int wordLen = 0;
        for (int i = 0; i < fullString.Length; i++)
        {
            var c = fullString[i];
            if (IsWordBreak(c))
            {
                if (wordMatch)
                {
                    // currentIndex equals wordLen - 1 only when the pattern and the word have the
                    // same length: "car" in "car" gives 1, while "car" in "cart" gives 3/4 = 0.75.
                    if (currentIndex == wordLen - 1)
                    {
                        finalScore += 1f;
                    }
                    else
                    {
                        finalScore += (float)searchPattern.Length / (float)wordLen;
                    }
                }

                currentIndex = -1;
                wordMatch = false;
                wordLen = 0;
            }
            else
            {
                wordLen++;
                // After a full match, the remaining characters only lengthen the word, which
                // lowers its score.
                if (wordMatch) { continue; }
                // Matching only begins at a word's first character; once a mismatch resets
                // currentIndex mid-word, the rest of that word is skipped.
                if (wordLen > 1 && currentIndex == -1) { continue; }

                var pc = searchPattern[currentIndex + 1];
                if (char.ToUpperInvariant(c) == char.ToUpperInvariant(pc))
                {
                    currentIndex++;
                }
                else
                {
                    currentIndex = -1;
                }

                if (currentIndex == searchPattern.Length - 1)
                {
                    wordMatch = true;
                }
            }
        }

        // The last word has no break after it, so it is scored here under the same rule.
        if (currentIndex != -1)
        {
            if (wordMatch)
            {
                if (currentIndex == wordLen - 1)
                {
                    finalScore += 1f;
                }
                else
                {
                    finalScore += (float)searchPattern.Length / (float)wordLen;
                }
            }
        }

        return finalScore;
    }

    public static bool ShouldIgnore(string word)
    {
        return IgnoreWordList.Contains(word);
    }

    public static bool ShouldIgnore(ReadOnlySpan<char> word)
    {
        return ShouldIgnore(word.ToString());
    }

    /// <summary>
    /// Splits input at word breaks into a case-insensitive set of distinct words, dropping
    /// ignore-list words; "The red-Car red" gives {"red", "Car"}.
    /// </summary>
    public static HashSet<string> Tokenize(ReadOnlySpan<char> input)
    {
        var tokens = new HashSet<string>(Utility.Search.SearchEngineHelpers.DefaultStringComparer);

        int startIndex = -1;
        for (int i = 0; i < input.Length; i++)
        {
            var c = input[i];
            if (IsWordBreak(c))
            {
                if (startIndex != -1)
                {
                    var len = i - startIndex;
                    var token = input.Slice(startIndex, len).ToString();
                    startIndex = -1;

                    if (!ShouldIgnore(token))
                    {
                        tokens.Add(token);
                    }
                }
            }
            else if (startIndex == -1)
            {
                startIndex = i;
            }
        }

        // Picks up a trailing word that has no break after it.
        if (startIndex != -1)
        {
            var token = input.Slice(startIndex).ToString();
            if (!ShouldIgnore(token))
            {
                tokens.Add(token);
            }
        }

        return tokens;
    }

    /// <summary>
    /// Fills prefArray with, for each position, the length of the longest proper prefix of pattern
    /// that also ends there; "abab" gives [0, 0, 1, 2]. prefArray must be at least as long as
    /// pattern.
    /// </summary>
    private static void FindPrefix(string pattern, int[] prefArray)
    {
        int fIndex = pattern.Length;
        int len = 0;
        prefArray[0] = 0;
        for (int i = 1; i < fIndex; i++)
        {
            if (pattern[i].Equals(pattern[len]))
            {
                len++;
                prefArray[i] = len;
            }
            else if (len != 0)
            {
                len = prefArray[len - 1];
                // Stepping i back re-examines the same character against the shorter fallback
                // prefix.
                i--;
            }
            else
            {
                prefArray[i] = 0;
            }
        }
    }

    /// <summary>
    /// Knuth–Morris–Pratt search: writes the start index of every match of pattern in mainString
    /// into locArray, in order, so locArray must have room for all of them.
    /// </summary>
    private static void kmpPattSearch(string mainString, string pattern, int[] locArray, int loc)
    {
        int mIndex = 0, pIndex = 0;
        int fIndex = mainString.Length;
        int iIndex = pattern.Length;
        int[] prefArr = new int[iIndex];
        FindPrefix(pattern, prefArr);

        loc = 0;

        while (mIndex < fIndex)
        {
            if (mainString[mIndex] == pattern[pIndex])
            {
                mIndex++;
                pIndex++;
            }

            if (pIndex == iIndex)
            {
                locArray[loc] = (mIndex - pIndex);
                loc++;
                // Falling back through the prefix table instead of restarting lets overlapping
                // matches be found: "aa" in "aaa" gives 0 and 1.
                pIndex = prefArr[pIndex - 1];
            }
            else if (mIndex < fIndex && pattern[pIndex] != mainString[mIndex])
            {
                if (pIndex != 0)
                {
                    pIndex = prefArr[pIndex - 1];
                }
                else
                {
                    mIndex++;
                }
            }
        }
    }
}
