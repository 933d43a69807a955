/* Stand-in for textFormatProc.dll. Each function returns 0, or -1 where a file can't be opened.
   get_informationX writes to result_file the number of rows, the number of columns and the first
   row's fields of org_text_file split at seperator_char, one item a line.
   format_processX rewrites org_text_file as comma-separated text into result_file: fields split at
   seperator_char, commas inside a field replaced by replace_char, spaces removed where
   delete_space is "1". The title line is the first line of header_file where one is given (in
   place of org_text_file's own when includingHeader is "1"), else org_text_file's first line
   where includingHeader is "1".
   teisei applies the corrections of teisei_file, one "row,column,value" a line (lines and fields
   of the comma-separated org_text_file counting from 0), and writes result_file. */
#include <stdlib.h>
#include <string.h>
#include "vmsDynLoad.h"

int get_informationX(char *org_text_file, char *result_file, char *seperator_char)
{
    FILE *in = fopen(org_text_file, "r"), *out;
    char *first = NULL, *line, **f;
    int rows = 0, n = 0, i;
    if (in == NULL || (out = fopen(result_file, "w")) == NULL) {
        if (in) fclose(in);
        return -1;
    }
    while ((line = readLine(in)) != NULL) {
        if (*line && rows++ == 0) first = line;
        else free(line);
    }
    f = first ? split(first, *seperator_char, 0, &n) : NULL;
    fprintf(out, "%d\n%d\n", rows, n);
    for (i = 0; i < n; i++) fprintf(out, "%s\n", f[i]);
    free(f);
    free(first);
    fclose(in);
    fclose(out);
    return 0;
}

static void writeFormatted(FILE *out, char *line, char sep, char replace, int deleteSpace)
{
    char *p;
    for (p = line; *p; p++) {
        if (*p == ',') {
            if (replace) fputc(replace, out);
        } else if (*p == sep) {
            fputc(',', out);
        } else if (*p != ' ' || !deleteSpace) {
            fputc(*p, out);
        }
    }
    fputc('\n', out);
}

int format_processX(char *org_text_file, char *seperator_char, char *replace_char, char *delete_space,
                    char *header_file, char *includingHeader, char *result_file)
{
    FILE *in = fopen(org_text_file, "r"), *out, *hp;
    char *line;
    int first = strcmp(includingHeader, "1") == 0;
    if (in == NULL || (out = fopen(result_file, "w")) == NULL) {
        if (in) fclose(in);
        return -1;
    }
    if (*header_file && (hp = fopen(header_file, "r")) != NULL) {
        if ((line = readLine(hp)) != NULL) fprintf(out, "%s\n", line);
        free(line);
        fclose(hp);
        if (first && (line = readLine(in)) != NULL) free(line);
    }
    while ((line = readLine(in)) != NULL) {
        writeFormatted(out, line, *seperator_char, *replace_char, strcmp(delete_space, "1") == 0);
        free(line);
    }
    fclose(in);
    fclose(out);
    return 0;
}

int teisei(char *org_text_file, char *result_file, char *teisei_file)
{
    FILE *in = fopen(org_text_file, "r"), *fix = fopen(teisei_file, "r"), *out = NULL;
    char **lines = NULL, *line, *copy, *col, *value, **f;
    int n = 0, i, r, c, nf;
    if (in == NULL || fix == NULL || (out = fopen(result_file, "w")) == NULL) {
        if (in) fclose(in);
        if (fix) fclose(fix);
        return -1;
    }
    while ((line = readLine(in)) != NULL) {
        lines = realloc(lines, sizeof(char *) * (n + 1));
        lines[n++] = line;
    }
    while ((line = readLine(fix)) != NULL) {
        col = strchr(line, ',');
        value = col ? strchr(col + 1, ',') : NULL;
        r = atoi(line);
        if (value != NULL && r >= 0 && r < n) {
            *value++ = 0;
            c = atoi(col + 1);
            copy = strdup(lines[r]);
            f = split(copy, ',', 0, &nf);
            if (c >= 0 && c < nf) {
                f[c] = value;
                lines[r] = realloc(lines[r], strlen(lines[r]) + strlen(value) + 1);
                joinInto(lines[r], f, nf);
            }
            free(f);
            free(copy);
        }
        free(line);
    }
    for (i = 0; i < n; i++) {
        fprintf(out, "%s\n", lines[i]);
        free(lines[i]);
    }
    free(lines);
    fclose(in);
    fclose(fix);
    fclose(out);
    return 0;
}
