using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using ERacunConnector.Models;

namespace ERacunConnector.Abstractions;

/// <summary>
/// Zajedničko sučelje svih eRačun provider implementacija.
/// </summary>
public interface IERacunProvider
{
    /// <summary>
    /// Vrsta provider-a.
    /// </summary>
    ProviderType ProviderType { get; }

    /// <summary>
    /// Šalje račun provider-u.
    /// </summary>
    Task<SendInvoiceResult> SendInvoiceAsync(InvoicePayload invoice, CancellationToken cancellationToken = default);

    /// <summary>
    /// Dohvaća primljene račune.
    /// </summary>
    Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoicesAsync(DateTime? since = null, CancellationToken cancellationToken = default);

    /// <summary>
    /// Vraća popis ulaznih računa prema zadanom opsegu.
    /// </summary>
    Task<IReadOnlyList<IncomingInvoiceInfo>> QueryIncomingInvoicesAsync(DateTime? since = null, IncomingInvoiceQueryScope scope = IncomingInvoiceQueryScope.Undelivered, CancellationToken cancellationToken = default);

    /// <summary>
    /// Vraća popis ulaznih računa koji još nisu preuzeti.
    /// </summary>
    [Obsolete("Use QueryIncomingInvoicesAsync with IncomingInvoiceQueryScope.Undelivered.")]
    Task<IReadOnlyList<IncomingInvoiceInfo>> QueryUnreceivedIncomingInvoicesAsync(DateTime? since = null, CancellationToken cancellationToken = default);

    /// <summary>
    /// Dohvaća jedan primljeni račun prema eRačun ID-u.
    /// </summary>
    Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoiceAsync(string electronicId, CancellationToken cancellationToken = default);

    /// <summary>
    /// Dohvaća status računa.
    /// </summary>
    Task<InvoiceStatusResult> GetInvoiceStatusAsync(string providerInvoiceId, CancellationToken cancellationToken = default);

    /// <summary>
    /// Označava račun plaćenim.
    /// </summary>
    Task MarkPaidAsync(MarkPaidRequest request, CancellationToken cancellationToken = default);

    /// <summary>
    /// Označava više računa plaćenima.
    /// </summary>
    Task MarkPaidBulkAsync(IReadOnlyList<MarkPaidRequest> requests, CancellationToken cancellationToken = default);

    /// <summary>
    /// Odbija račun.
    /// </summary>
    Task RejectAsync(RejectInvoiceRequest request, CancellationToken cancellationToken = default);

    /// <summary>
    /// Dohvaća API ključ.
    /// </summary>
    Task<string> GetApiKeyAsync(CancellationToken cancellationToken = default);

    /// <summary>
    /// Provjerava dostupnost provider-a.
    /// </summary>
    Task<string> PingAsync(CancellationToken cancellationToken = default);
}
