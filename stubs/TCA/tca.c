/* STAND-IN for TCA.dll, the vendor library that drives the turnstile controllers on a serial line
 * (CqsTca declares its nine exports), which can't be had here. Built by the library's build as
 * libTCA.so, which Mono loads for "TCA.dll". The line is a TCP connection: port n (zero-based, as
 * CqsTca passes it) is 127.0.0.1:30000+n, where the controller stand-in (stubs/ControladoraTCA.vb)
 * listens. Each call sends one text line "<command> <turnstile> [args]" and reads the answer
 * "<1|0> [data]"; 1 means the controller accepted. One line is open at a time. */
#include <arpa/inet.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

static int linha = -1, porta_aberta = -1;
static pthread_mutex_t trava = PTHREAD_MUTEX_INITIALIZER;

/* Sends a command and leaves the answer's data (after "1 ") in dados; 0 on any failure. */
static int comando(const char *texto, char *dados, size_t tamanho) {
    char resposta[256];
    size_t lidos = 0;
    int ok = 0;
    pthread_mutex_lock(&trava);
    if (linha >= 0 && write(linha, texto, strlen(texto)) == (ssize_t)strlen(texto)) {
        while (lidos < sizeof resposta - 1 && read(linha, resposta + lidos, 1) == 1 && resposta[lidos] != '\n') lidos++;
        resposta[lidos] = 0;
        ok = resposta[0] == '1';
        if (ok && dados) snprintf(dados, tamanho, "%s", lidos > 2 ? resposta + 2 : "");
    }
    pthread_mutex_unlock(&trava);
    return ok;
}

int EncerraComunicacao(void);

/* Opening the line already open keeps it; opening another closes the first. */
int InicializaComunicacao(int portacom) {
    struct sockaddr_in endereco = {0};
    if (linha >= 0 && portacom == porta_aberta) return 1;
    EncerraComunicacao();
    endereco.sin_family = AF_INET;
    endereco.sin_port = htons(30000 + portacom);
    endereco.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    linha = socket(AF_INET, SOCK_STREAM, 0);
    porta_aberta = portacom;
    if (connect(linha, (struct sockaddr *)&endereco, sizeof endereco) == 0) return 1;
    close(linha);
    linha = -1;
    return 0;
}

int EncerraComunicacao(void) {
    if (linha >= 0) close(linha);
    linha = -1;
    return 1;
}

int InicializacaoRelogio(int catraca, const char *buffer) {
    char texto[64];
    snprintf(texto, sizeof texto, "I %d\n", catraca);
    return comando(texto, NULL, 0);
}

int AcertaDataHora(int catraca, int dia, int mes, int ano, int hora, int minuto, int segundo) {
    char texto[96];
    snprintf(texto, sizeof texto, "H %d %02d/%02d/%04d %02d:%02d:%02d\n", catraca, dia, mes, ano, hora, minuto, segundo);
    return comando(texto, NULL, 0);
}

/* The controller answers the state byte: 49 ('1') when a packet is waiting. */
int Polling(int catraca, unsigned char *dados) {
    char texto[64], resposta[16];
    snprintf(texto, sizeof texto, "P %d\n", catraca);
    if (!comando(texto, resposta, sizeof resposta)) return 0;
    *dados = (unsigned char)atoi(resposta);
    return 1;
}

/* The waiting packet comes as 32 hex digits into the 16-byte buffer. */
int SolicitaDados(int catraca, unsigned char *dados) {
    char texto[64], resposta[64];
    unsigned int valor;
    snprintf(texto, sizeof texto, "S %d\n", catraca);
    if (!comando(texto, resposta, sizeof resposta) || strlen(resposta) < 32) return 0;
    for (int i = 0; i < 16; i++) {
        sscanf(resposta + 2 * i, "%2x", &valor);
        dados[i] = (unsigned char)valor;
    }
    return 1;
}

int ConfirmaRecebimento(int catraca, int situacao) {
    char texto[64];
    snprintf(texto, sizeof texto, "C %d %d\n", catraca, situacao);
    return comando(texto, NULL, 0);
}

int AcionaSolenoide(int catraca, int direcao, int tempo, const char *motivo) {
    char texto[128];
    snprintf(texto, sizeof texto, "A %d %d %d %s\n", catraca, direcao, tempo, motivo);
    return comando(texto, NULL, 0);
}

int AcessoNegado(int catraca, const char *motivo) {
    char texto[128];
    snprintf(texto, sizeof texto, "N %d %s\n", catraca, motivo);
    return comando(texto, NULL, 0);
}
