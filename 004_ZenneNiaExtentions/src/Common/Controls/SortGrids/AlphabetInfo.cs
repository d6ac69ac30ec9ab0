/*
 * Describes a contiguous letter range for sorting. The default is Latin, a–z and A–Z with 26
 * letters; it becomes Cyrillic when the first character of a sample string is Cyrillic. The bounds
 * are inclusive character codes, and the IsValid methods test a character against them.
 */
namespace ZenneNia.Extentions.Common.Controls.SortGrids
{
  public class AlphabetInfo
  {
    int _lettersStartingIndexLower = 'a';
    int _lettersEndingIndexLower = 'z';

    int _lettersStartingIndexUpper = 'A';
    int _lettersEndingIndexUpper = 'Z';

    int _numberOfLetters = 26;

    string _name = "en-ANSI";

    public AlphabetInfo()
    {
    }

    public static AlphabetInfo GetAlphabetInfoFromCharacter(string characters)
    {
      AlphabetInfo ai = new AlphabetInfo();

      try
      {

        if (!string.IsNullOrWhiteSpace(characters))
        {

          // Only the first character is checked. An upper-case and a lower-case Cyrillic first
          // letter give the same settings, А–Я and а–я with 32 letters each; Ё and ё fall outside
          // these ranges. Any other first character, or a null or blank string, keeps the Latin
          // defaults, so "apple" gives a–z.
          if (characters[0] >= 'А' && characters[0] <= 'Я')
          {
            ai.LettersStartingIndexUpper = 'А';
            ai.LettersEndingIndexUpper = 'Я';

            ai.LettersStartingIndexLower = 'а';
            ai.LettersEndingIndexLower = 'я';

            ai.NumberOfLetters = 32;
            ai._name = "ru-Kirilica";
          }
          if (characters[0] >= 'а' && characters[0] <= 'я')
          {
            ai.LettersStartingIndexLower = 'а';
            ai.LettersEndingIndexLower = 'я';

            ai.LettersStartingIndexUpper = 'А';
            ai.LettersEndingIndexUpper = 'Я';

            ai.NumberOfLetters = 32;
            ai._name = "ru-Kirilica";
          }
        }
      }
      catch
      {
      }
      return ai;
    }
    public bool IsValidUpperLetter(char character)
    {
      // The bounds are inclusive: with Latin settings 'Z' is valid and '[', just past it, is not.
      if (character < LettersStartingIndexUpper || character > LettersEndingIndexUpper)
      {
        return false;
      }
      else
        return true;
    }
    public bool IsValidLowerLetter(char character)
    {
      if (character < LettersStartingIndexLower || character > LettersEndingIndexLower)
      {
        return false;
      }
      else
        return true;
    }

    public int LettersStartingIndexLower { get { return _lettersStartingIndexLower; } set { _lettersStartingIndexLower = value; } }
    public int LettersEndingIndexLower { get { return _lettersEndingIndexLower; } set { _lettersEndingIndexLower = value; } }

    public int LettersStartingIndexUpper { get { return _lettersStartingIndexUpper; } set { _lettersStartingIndexUpper = value; } }
    public int LettersEndingIndexUpper { get { return _lettersEndingIndexUpper; } set { _lettersEndingIndexUpper = value; } }

    public int NumberOfLetters { get { return _numberOfLetters; } set { _numberOfLetters = value; } }
  }

}
