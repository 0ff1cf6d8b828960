/*
 * Stand-in for the two kernel32.dll calls that the services' IniFile classes make:
 * GetPrivateProfileString and WritePrivateProfileString. It reads and writes the ini file for
 * real. Windows paths are taken as Windows takes them: backslashes are separators and every part
 * of the path is matched without regard to letter case.
 */
#include <ctype.h>
#include <dirent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define MAXLINE 4096

/* Turns a Windows path into the path of an existing file here, matching each part without
   regard to case; a part that does not exist (a new file) is kept as it is written. */
static void resolve_path(const char *win, char *out, size_t size)
{
    char path[MAXLINE];
    char *part, *save;
    snprintf(path, sizeof path, "%s", win);
    for (char *p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    out[0] = '\0';
    if (path[0] == '/')
        snprintf(out, size, "/");
    for (part = strtok_r(path, "/", &save); part; part = strtok_r(NULL, "/", &save)) {
        const char *dirname = out[0] ? out : ".";
        const char *found = part;
        DIR *dir = opendir(dirname);
        struct dirent *entry;
        while (dir && (entry = readdir(dir)) != NULL) {
            if (strcasecmp(entry->d_name, part) == 0) {
                found = entry->d_name;
                break;
            }
        }
        size_t len = strlen(out);
        snprintf(out + len, size - len, "%s%s", (len > 0 && out[len - 1] != '/') ? "/" : "", found);
        if (dir)
            closedir(dir);
    }
}

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s))
        s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return s;
}

/* Returns 1 when the line is the header of the section, 0 for another header, -1 for no header. */
static int section_header(char *line, const char *section)
{
    char *s = trim(line), *close;
    if (*s != '[' || (close = strchr(s, ']')) == NULL)
        return -1;
    *close = '\0';
    return strcasecmp(trim(s + 1), section) == 0;
}

/* Splits "key = value" in place; returns the key, or NULL for a line with no '='. */
static char *split_key(char *line, char **value)
{
    char *eq = strchr(line, '=');
    if (eq == NULL)
        return NULL;
    *eq = '\0';
    *value = trim(eq + 1);
    return trim(line);
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buffer, int size, const char *file)
{
    char path[MAXLINE], line[MAXLINE], value[MAXLINE];
    int in_section = 0, found = 0;
    FILE *f;

    if (size <= 0)
        return 0;
    snprintf(value, sizeof value, "%s", def ? def : "");
    resolve_path(file, path, sizeof path);
    if ((f = fopen(path, "r")) != NULL) {
        while (!found && fgets(line, sizeof line, f)) {
            char copy[MAXLINE], *val, *name;
            snprintf(copy, sizeof copy, "%s", line);
            int header = section_header(copy, section);
            if (header >= 0) {
                in_section = header;
                continue;
            }
            if (!in_section || (name = split_key(line, &val)) == NULL || strcasecmp(name, key) != 0)
                continue;
            size_t len = strlen(val);
            /* a value in matching quotes is given without them */
            if (len >= 2 && (val[0] == '"' || val[0] == '\'') && val[len - 1] == val[0]) {
                val[len - 1] = '\0';
                val++;
            }
            snprintf(value, sizeof value, "%s", val);
            found = 1;
        }
        fclose(f);
    }
    if (!found) {
        /* trailing blanks of the default are dropped */
        size_t len = strlen(value);
        while (len > 0 && value[len - 1] == ' ')
            value[--len] = '\0';
    }
    /* the result is cut to the buffer, which always ends in a null */
    int n = (int)strlen(value);
    if (n > size - 1)
        n = size - 1;
    memcpy(buffer, value, n);
    buffer[n] = '\0';
    return n;
}

long WritePrivateProfileString(const char *section, const char *key, const char *val, const char *file)
{
    char path[MAXLINE], line[MAXLINE];
    char *text = NULL;
    size_t text_len = 0;
    int in_section = 0, section_seen = 0, written = 0;
    FILE *f, *out;

    if (section == NULL || file == NULL)
        return 0;
    resolve_path(file, path, sizeof path);
    out = open_memstream(&text, &text_len);
    if ((f = fopen(path, "r")) != NULL) {
        while (fgets(line, sizeof line, f)) {
            char copy[MAXLINE], *v, *name;
            snprintf(copy, sizeof copy, "%s", line);
            int header = section_header(copy, section);
            if (header >= 0) {
                /* a new key goes at the end of its section */
                if (in_section && !written && key && val) {
                    fprintf(out, "%s=%s\r\n", key, val);
                    written = 1;
                }
                in_section = header;
                section_seen |= header;
                if (in_section && key == NULL)
                    continue;   /* the whole section is deleted */
                fputs(line, out);
                continue;
            }
            if (in_section) {
                if (key == NULL)
                    continue;
                snprintf(copy, sizeof copy, "%s", line);
                if ((name = split_key(copy, &v)) != NULL && strcasecmp(name, key) == 0) {
                    if (val && !written)
                        fprintf(out, "%s=%s\r\n", key, val);   /* replaced */
                    written = 1;                                /* or deleted, when val is NULL */
                    continue;
                }
            }
            fputs(line, out);
        }
        fclose(f);
    }
    if (!written && key && val) {
        fflush(out);
        if (text_len > 0 && text[text_len - 1] != '\n')
            fputs("\r\n", out);
        if (!section_seen)
            fprintf(out, "[%s]\r\n", section);
        fprintf(out, "%s=%s\r\n", key, val);
    }
    fclose(out);
    if ((f = fopen(path, "w")) == NULL) {
        free(text);
        return 0;
    }
    fwrite(text, 1, text_len, f);
    fclose(f);
    free(text);
    return 1;
}
