/*
 * Stand-in for shlwapi.dll, the Windows shell helper library, which Linux does not have. Only the
 * function MdlSorting.vb declares: StrCmpLogicalW, the natural order of the list sorters.
 *
 * Mono hands the strings over as UTF-8 (Declare Auto). Runs of digits compare as numbers ("item2"
 * before "item10", leading zeros ignored), other characters one by one without regard to ASCII
 * case. The result is -1, 0 or 1.
 */
#include <ctype.h>

int StrCmpLogicalW(const char *a, const char *b)
{
    while (*a && *b) {
        if (isdigit((unsigned char)*a) && isdigit((unsigned char)*b)) {
            while (*a == '0') a++;
            while (*b == '0') b++;
            const char *end_a = a, *end_b = b;
            while (isdigit((unsigned char)*end_a)) end_a++;
            while (isdigit((unsigned char)*end_b)) end_b++;
            if (end_a - a != end_b - b) return end_a - a < end_b - b ? -1 : 1;
            for (; a < end_a; a++, b++)
                if (*a != *b) return *a < *b ? -1 : 1;
            continue;
        }
        int ca = tolower((unsigned char)*a), cb = tolower((unsigned char)*b);
        if (ca != cb) return ca < cb ? -1 : 1;
        a++;
        b++;
    }
    return *a ? 1 : (*b ? -1 : 0);
}
