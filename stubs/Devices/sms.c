/* Stand-in for the phone's sms.dll (Mono loads libsms.so for it). It sends nothing: each message
 * is decoded from what SMS.vb hands over and appended to an outbox file, named by the variable
 * SMS_OUTBOX (default sms-outbox.txt in the working folder), as "<number>\t<text>" lines.
 * A send fails, as without a signal, when the outbox cannot be written. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>

/* Appends the UTF-16LE text of n code units (or up to a zero unit when n < 0) as UTF-8. */
static void put_utf16(FILE *f, const unsigned char *p, long n)
{
    for (long i = 0; n < 0 || i < n; i++) {
        if (n < 0 && p[2 * i] == 0) break; /* the address carries a single zero byte at its end */
        unsigned c = p[2 * i] | (p[2 * i + 1] << 8);
        if (c >= 0xD800 && c < 0xDC00 && (n < 0 || i + 1 < n)) {
            unsigned lo = p[2 * i + 2] | (p[2 * i + 3] << 8);
            c = 0x10000 + ((c - 0xD800) << 10) + (lo - 0xDC00);
            i++;
        }
        if (c < 0x80) fputc(c, f);
        else if (c < 0x800) { fputc(0xC0 | c >> 6, f); fputc(0x80 | (c & 0x3F), f); }
        else if (c < 0x10000) { fputc(0xE0 | c >> 12, f); fputc(0x80 | ((c >> 6) & 0x3F), f); fputc(0x80 | (c & 0x3F), f); }
        else { fputc(0xF0 | c >> 18, f); fputc(0x80 | ((c >> 12) & 0x3F), f); fputc(0x80 | ((c >> 6) & 0x3F), f); fputc(0x80 | (c & 0x3F), f); }
    }
}

intptr_t SmsOpen(const char *protocol, int modes, intptr_t *handle, intptr_t event)
{
    *handle = 1;
    return 0;
}

intptr_t SmsSendMessage(intptr_t handle, int smsc, const unsigned char *destination, int validity,
                        const unsigned char *data, int size, const unsigned char *providerData,
                        int providerDataSize, int encoding, int options, int messageId)
{
    const char *name = getenv("SMS_OUTBOX");
    FILE *f = fopen(name && *name ? name : "sms-outbox.txt", "a");
    if (!f) return 1;
    put_utf16(f, destination + 4, -1); /* after the 4-byte address type */
    fputc('\t', f);
    put_utf16(f, data, size / 2);
    fputc('\n', f);
    return fclose(f) == 0 ? 0 : 1;
}

intptr_t SmsClose(intptr_t handle)
{
    return 0;
}
