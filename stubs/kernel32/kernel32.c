/* Stand-in for GetPrivateProfileStringA of Windows' kernel32.dll, which can't be had here: it
   reads one value of an .ini file as Windows does, for Licencia's Declare of that function. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

/* Cuts the blanks at both ends of texto, in place. */
static char *recortar(char *texto)
{
    char *fin;
    while (isspace((unsigned char)*texto)) texto++;
    fin = texto + strlen(texto);
    while (fin > texto && isspace((unsigned char)fin[-1])) *--fin = '\0';
    return texto;
}

/* Copies the value of clave in [seccion] of archivo, or where the file, the section or the key is
   missing the default less its trailing blanks, into destino, ended with a null within tamano.
   Names are compared without regard to case, and "\" in the path is a separator. Returns the
   number of characters copied. */
long GetPrivateProfileStringA(const char *seccion, const char *clave, const char *defecto,
                              char *destino, unsigned int tamano, const char *archivo)
{
    char ruta[4096], linea[4096], *texto, *igual;
    const char *valor = NULL;
    int en_seccion = 0;
    size_t largo;
    FILE *f;

    snprintf(ruta, sizeof ruta, "%s", archivo);
    for (texto = ruta; *texto; texto++)
        if (*texto == '\\') *texto = '/';
    f = fopen(ruta, "r");
    while (f != NULL && valor == NULL && fgets(linea, sizeof linea, f) != NULL) {
        texto = recortar(linea);
        if (*texto == '[') {
            texto = strtok(texto + 1, "]");
            en_seccion = texto != NULL && strcasecmp(recortar(texto), seccion) == 0;
        } else if (en_seccion && (igual = strchr(texto, '=')) != NULL) {
            *igual = '\0';
            if (strcasecmp(recortar(texto), clave) == 0) valor = recortar(igual + 1);
        }
    }
    if (f != NULL) fclose(f);
    if (valor == NULL) valor = defecto != NULL ? defecto : "";
    largo = strlen(valor);
    while (largo > 0 && valor[largo - 1] == ' ') largo--;
    if (tamano == 0) return 0;
    if (largo > tamano - 1) largo = tamano - 1;
    memcpy(destino, valor, largo);
    destino[largo] = '\0';
    return (long)largo;
}
