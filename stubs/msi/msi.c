/* Stands in for Windows Installer's msi.dll (MsiGetProductInfoA), which Linux lacks.
   Answers from a file of installed products, named by the environment variable MSI_PRODUCTS_FILE
   (default: products.ini in the current directory), one section per product code:
       [{PRODUCT-CODE}]
       VersionString=2.0.15.0
   Built as libmsi.so; Mono finds it through the dllmap of UWS.Configuration.dll.config. */
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <stdlib.h>

#define ERROR_SUCCESS 0
#define ERROR_INVALID_PARAMETER 87
#define ERROR_MORE_DATA 234
#define ERROR_UNKNOWN_PRODUCT 1605
#define ERROR_UNKNOWN_PROPERTY 1608

static char *trim(char *s)
{
    char *e;
    while (*s == ' ' || *s == '\t') s++;
    e = s + strlen(s);
    while (e > s && (e[-1] == '\n' || e[-1] == '\r' || e[-1] == ' ' || e[-1] == '\t')) *--e = 0;
    return s;
}

unsigned int MsiGetProductInfoA(const char *product, const char *property, char *value, unsigned int *len)
{
    const char *path = getenv("MSI_PRODUCTS_FILE");
    char line[1024], *s, *eq;
    int inProduct = 0, productFound = 0;
    FILE *f;

    if (product == NULL || property == NULL || strlen(product) != 38 || product[0] != '{' || (value != NULL && len == NULL))
        return ERROR_INVALID_PARAMETER;
    f = fopen(path && *path ? path : "products.ini", "r");
    if (f == NULL)
        return ERROR_UNKNOWN_PRODUCT;
    while (fgets(line, sizeof line, f)) {
        s = trim(line);
        if (*s == '[') {
            s[strcspn(s, "]")] = 0;
            inProduct = strcasecmp(s + 1, product) == 0;
            productFound |= inProduct;
        } else if (inProduct && (eq = strchr(s, '=')) != NULL) {
            *eq = 0;
            if (strcasecmp(trim(s), property) == 0) {
                size_t n = strlen(trim(eq + 1));
                unsigned int ret = ERROR_SUCCESS;
                fclose(f);
                if (value != NULL) {
                    if (n >= *len) {
                        ret = ERROR_MORE_DATA;
                        if (*len > 0) { memcpy(value, trim(eq + 1), *len - 1); value[*len - 1] = 0; }
                    } else {
                        strcpy(value, trim(eq + 1));
                    }
                }
                if (len != NULL) *len = (unsigned int)n;
                return ret;
            }
        }
    }
    fclose(f);
    return productFound ? ERROR_UNKNOWN_PROPERTY : ERROR_UNKNOWN_PRODUCT;
}
