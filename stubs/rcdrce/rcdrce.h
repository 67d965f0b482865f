/* Stand-in for the device's recorder library (rcdrce.dll), for running the
 * program on Linux under Mono: helpers shared by rcdrce.c and sonnet.c. */
#ifndef RCDRCE_H
#define RCDRCE_H

#include <stddef.h>
#include <stdint.h>

/* UTF-8 (n bytes, or up to the NUL when n == (size_t)-1) to a new
 * NUL-terminated UTF-16LE buffer; *len (if given) gets its length in units. */
uint16_t *rc_utf16(const char *s, size_t n, size_t *len);

/* Copy of a path (NULL counts as "") with every '\' turned into '/'. */
char *rc_path(const char *s);

#endif
